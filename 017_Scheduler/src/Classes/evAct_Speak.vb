' Implements the scheduler's "Speak Something" event action: it holds either a text string or a
' file path to speak, an optional list of speaker client destinations, and flags for waiting on
' speech and for phone routing. BuildUI renders the editing controls, ProcessPostUI reads the
' posted form back into the fields using the same control base names, and FormatUI renders the
' read-only summary of the action. ActionConfigured decides whether enough is set to run and
' mirrors that answer into the ACTION_CONFIGURED bit of the Misc flags. At run time Handle looks
' up the owning event by evRef, splits a file into lines or sentences if needed, and passes each
' piece to gSpeech.speakdev with a comma-joined Host:Instance destination list.
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.ComponentModel
Imports HomeSeerAPI
Imports Scheduler.clsJQuery
Imports System.Runtime.Serialization
Imports Newtonsoft.Json

Namespace Classes
    ''' <summary>
    ''' Serializable with OptionalField on later members, so binary streams that lack those members
    ''' still load; BinaryFormatter does not run constructors or field initializers, so such missing
    ''' fields come back as type defaults (False, Nothing) rather than the values written here.
    ''' </summary>
    <Serializable()> _
    Public Class EvACT_SPEAK
        Implements EvAct_BASE

        ''' <summary>
        ''' Reference of the owning event; Handle passes it to EventManager.GetEvent and EventName,
        ''' and BuildUI passes it to the advanced-mode button.
        ''' </summary>
        Private mvarevref As Integer
        Private mvaraction_order As Integer
        <OptionalField(VersionAdded:=2)>
        Public mvarTriggerGroupID As Short
        Private mvarMessage As String = ""
        ''' <summary>
        ''' Bit set of evActMISC values, changed only through Or and And Not in Misc_Set and
        ''' Misc_Clear or replaced whole through Misc; ActionConfigured keeps the ACTION_CONFIGURED
        ''' bit in step with its result.
        ''' </summary>
        Private mvar_aMisc As UInteger
        Private mvarActionAdvanced As Boolean
        ''' <summary>
        ''' Excluded from JSON, so after a JSON load it holds the True set by the constructor;
        ''' ProcessPostUI sets it from the RouteToPhone control, and FormatUI reports a False value
        ''' as the "Do Not Speak out the Phone" option.
        ''' </summary>
        <OptionalField(VersionAdded:=2)> <JsonIgnore>
        Public speak_to_phone As Boolean ' Whether to route the speech events to the phone system environment
        ''' <summary>
        ''' With DefaultValue True and IgnoreAndPopulate, Newtonsoft leaves this out of the JSON
        ''' while it is True and fills in True when the member is absent on load.
        ''' </summary>
        <OptionalField(VersionAdded:=2)> <DefaultValue(True), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public StripHTML As Boolean = True
        ''' <summary>
        ''' Chosen speaker clients; when Nothing or empty, Handle speaks without a client list.
        ''' FormatUI and Handle skip Nothing entries, which AddDestination can add.
        ''' </summary>
        <OptionalField(VersionAdded:=2)>
        Public SCList As List(Of clsSpeakerClientInfo)
        <OptionalField(VersionAdded:=2)> <DefaultValue(True), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public SpeakFile As Boolean = False
        <OptionalField(VersionAdded:=2)> <DefaultValue(""), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public SpeakFileName As String = ""
        Private mvarUnlisted As Boolean
        <OptionalField(VersionAdded:=2)> <DefaultValue(""), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public speak_string As String = ""
        <OptionalField(VersionAdded:=2)> <DefaultValue(False), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public audio_wait As Boolean

        <JsonIgnore()>
        Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
            Get
                ' The getter turns a Nothing message into an empty string and stores it, so
                ' callers never receive Nothing.
                If (mvarMessage Is Nothing) Then
                    mvarMessage = ""
                End If
                Return mvarMessage
            End Get
            Set(ByVal value As String)
                If (value Is Nothing) Then
                    mvarMessage = ""
                    Exit Property
                End If
                mvarMessage = value
            End Set
        End Property

        Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
            Get
                Return "Speak Something"
            End Get
        End Property

        Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            ' The And result is nonzero when any requested bit is set, which VB converts to True;
            ' for example flags 5 and CheckMisc 4 give 4, so True, while CheckMisc 2 gives 0, so
            ' False.
            If (mvar_aMisc And CheckMisc) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
            ' Or only adds bits, so setting a flag that is already set changes nothing.
            mvar_aMisc = mvar_aMisc Or Misc
        End Sub

        Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
            ' And Not clears just the given bits and keeps every other flag.
            mvar_aMisc = mvar_aMisc And Not Misc
        End Sub

        Public Property Misc() As UInteger Implements EvAct_BASE.Misc
            Get
                Return mvar_aMisc
            End Get
            Set(ByVal Value As UInteger)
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

        <DefaultValue(0), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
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
                Action_Type = ACTION_TYPE.ACTION_SPEAK
            End Get
        End Property

        ''' <summary>
        ''' The getter returns True whatever is assigned, and the setter discards its value, so
        ''' BuildUI always renders the file, wait and speaker controls.
        ''' </summary>
        Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                Return True
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property

        Public Sub New()
            ' Routing to the phone is on by default for new actions and for JSON loads, since the
            ' field is not stored in JSON.
            speak_to_phone = True
        End Sub

        ''' <summary>
        ''' Leaves SCList as an empty list whether it started as Nothing or held entries; any
        ''' exception is swallowed.
        ''' </summary>
        Sub SCListReset()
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
        ''' Matches by building "host:instance" on both sides and comparing the strings exactly, so
        ''' case and surrounding spaces matter. A Nothing SCList throws inside the loop, the
        ''' exception is caught, and the result is False.
        ''' </summary>
        Function IsSpeakerSelected(ByVal host As String, ByVal instance As String) As Boolean
            Try
                For Each sc In SCList
                    If sc.Host & ":" & sc.Instance = host & ":" & instance Then
                        Return True
                    End If
                Next
            Catch ex As Exception

            End Try
            Return False
        End Function

        Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                Dim config As Boolean = False
                ' Nothing values are replaced by empty strings so the checks below and later code
                ' see a string.
                If SpeakFileName Is Nothing Then SpeakFileName = ""
                If speak_string Is Nothing Then speak_string = ""
                ' In file mode the path must be non-empty and the file must exist at the moment
                ' this property is read; in text mode any non-empty text counts, even one made
                ' only of spaces.
                If SpeakFile Then
                    If Not (String.IsNullOrEmpty(SpeakFileName)) Then
                        If (File.Exists(SpeakFileName)) Then
                            config = True
                        End If
                    Else
                        config = False
                    End If
                Else
                    If (String.IsNullOrEmpty(speak_string)) Then
                        config = False
                    Else
                        config = True
                    End If
                End If
                ' Reading this property has a side effect: the ACTION_CONFIGURED bit in Misc is
                ' set or cleared to match the result.
                If (config) Then
                    Call Me.Misc_Set(evActMISC.ACTION_CONFIGURED)
                Else
                    Call Me.Misc_Clear(evActMISC.ACTION_CONFIGURED)
                End If
                Return config
            End Get
        End Property


        ''' <summary>
        ''' Returns HTML for the editing controls; each control name is a base name plus sUnique,
        ''' and the base names SpeakText, SpeakFile, WaitFinish and SpeakFileName are the ones
        ''' ProcessPostUI handles.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
            Dim stb As New StringBuilder

            Try
                ' The text box is shown only in text mode; after the user ticks SpeakFile the text
                ' box disappears and the file selector is shown instead.
                If Not SpeakFile Then
                    ' Ask for the text if the user is NOT going to speak a file
                    stb.Append("Text to be spoken: ")
                    Dim sT As New clsJQuery.jqToolTip("Use $$time to speak the time, and $$date to speak the date.")
                    stb.Append(sT.build())
                    Dim jq As New jqTextBox("SpeakText" & sUnique, "text", speak_string, "Events", 100, True)
                    jq.dialogCaption = "Speak Text"
                    stb.Append(jq.Build)
                    stb.Append("<br>" & vbCrLf)
                End If

                ' Any non-default setting (waiting, file mode, phone routing off, or chosen
                ' clients) asks for the advanced controls.
                If (audio_wait Or SpeakFile Or Not speak_to_phone Or (SCList IsNot Nothing AndAlso SCList.Count > 0)) Then
                    ActionAdvancedMode = True
                End If

                If ActionAdvancedMode Then

                    Dim jq As New jqCheckBox("SpeakFile" & sUnique, "", "Events", True, True)
                    jq.checked = SpeakFile
                    stb.Append(jq.Build & "&nbsp;Speak the contents of a file")
                    stb.Append("<br>" & vbCrLf)
                    jq = New jqCheckBox("WaitFinish" & sUnique, "", "Events", True, True)
                    jq.checked = audio_wait
                    stb.Append(jq.Build & "&nbsp;Wait for Speech to Finish")
                    stb.Append("<br>" & vbCrLf)
                    stb.Append("<br>" & vbCrLf)
                    ' The file selector starts at "/" and offers .txt, .htm and .html; the current
                    ' path, if any, is shown HTML-encoded before it so characters in the path
                    ' appear as text.
                    If SpeakFile Then
                        Dim jqt As New jqLocalFileSelector("SpeakFileName" & sUnique, "Events", True)
                        jqt.path = "/"
                        jqt.AddExtension("*.txt")
                        jqt.AddExtension("*.htm")
                        jqt.AddExtension("*.html")
                        stb.Append("File to be Spoken: ")
                        If Not String.IsNullOrEmpty(SpeakFileName) Then stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(SpeakFileName) & "</font>" & Web_UI_Util.AddNBSP(2))
                        stb.Append(jqt.Build())
                        stb.Append("<br>" & vbCrLf)
                    End If

                    ' Appends the markup Global_Utils.GetSCList builds from sUnique and the
                    ' current SCList selections.
                    stb.Append(Global_Utils.GetSCList(sUnique, True, SCList))
                Else
                    stb.Append("<br>" & vbCrLf)
                    stb.Append(eventsPageBuilder.AddAdvancedButton("AdvancedModeA_", ActionAdvancedMode, evRef.ToString, True))
                End If


            Catch ex As Exception
                ' Errors are both logged through WriteMon and appended to the returned HTML, so
                ' the page shows the message instead of the controls that failed.
                Call WriteMon("Error", "Exception in (Action Name)/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in (Action Name)/Build UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function


        ''' <summary>
        ''' Data is a URL-encoded form post; every key naming a control of this ActionID updates its
        ''' matching field, and the returned text holds messages for the user, empty when nothing
        ''' needed reporting.
        ''' </summary>
        Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
            Dim stb As New StringBuilder

            ' An empty post changes nothing and reports nothing.
            If StringIsNullOrEmpty(Data) Then Return ""
            Dim parts As Collections.Specialized.NameValueCollection
            Dim stemp As String
            Dim sValue As String
            Dim parsed As eventsPageBuilder.EventWebControlInfo
            Dim sSCList As String()
            Dim newSCList As New List(Of clsSpeakerClientInfo)
            Dim SC As clsSpeakerClientInfo
            Dim RebuildSCList As Boolean = False
            Dim uMessage As String = ""


            Try
                GetSpeakerClientList()
                parts = HttpUtility.ParseQueryString(Data)
                If (Not parts Is Nothing) Then
                    If (parts.Count > 0) Then
                        Dim ctrlName As String = ""
                        For i = 0 To parts.Count - 1
                            ctrlName = parts.GetKey(i)
                            Dim sValue2 As String = parts(ctrlName).Trim
                            If Not ctrlName Is Nothing Then
                                ' This shouldn't happen, but sometimes ad blockers will block the id and we won't be able to make the connection short of recording everything.
                                If StringIsNullOrEmpty(ctrlName) Then Continue For
                                ' The "id" key is not a control of this action and is skipped.
                                If ctrlName.Trim = "id" Then Continue For

                                parsed = eventsPageBuilder.Util_Get_Control_Info(ctrlName.Trim)
                                ' Keys that eventsPageBuilder.Util_Get_Control_Info cannot decode,
                                ' or that belong to another trigger or action, are ignored, so one
                                ' post can carry many actions' controls.
                                If (Not parsed.Decoded = True) Then
                                    ' Unparsed control?
                                    Continue For
                                End If
                                If (Not parsed.TriggerORActionID = ActionID) Then
                                    Continue For
                                End If
                                Select Case parsed.Name_or_ID
                                    Case "SpeakerClients"
                                        'Select multiple for L-HSTouch-Master|PI_LHSTouch
                                        If Not sValue2 Is Nothing AndAlso Not String.IsNullOrEmpty(sValue2.Trim) Then
                                            ' The value is a "|"-separated list; for example
                                            ' "hostA:1|hostB" yields two decoded entries, and
                                            ' because "hostB" has no colon RebuildSCList is set so
                                            ' the user is told their entry was rewritten.
                                            sSCList = Split(sValue2, "|")
                                            If sSCList IsNot Nothing AndAlso sSCList.Length > 0 Then
                                                For Each SC_String In sSCList
                                                    SC = SCStringDecode(SC_String)
                                                    If SC IsNot Nothing Then
                                                        If SC_String.Contains(":") = False Then RebuildSCList = True
                                                        newSCList.Add(SC)
                                                    End If
                                                Next
                                            End If
                                        End If
                                        ' SCList is replaced wholesale by the posted selection, so
                                        ' an empty SpeakerClients value clears every destination.
                                        If SCList Is Nothing Then
                                            SCList = New List(Of clsSpeakerClientInfo)
                                        Else
                                            SCList.Clear()
                                        End If
                                        For Each SC In newSCList
                                            If SC IsNot Nothing Then
                                                SCList.Add(SC)
                                            End If
                                        Next

                                    Case "RouteToPhone"
                                        ' Set speak_phone
                                        If (sValue2 IsNot Nothing) Then
                                            ' Only "checked" or "unchecked", in any case, change
                                            ' the flag; any other value leaves it as it was. The
                                            ' same rule applies to WaitFinish and SpeakFile.
                                            If (sValue2.Trim.ToLower = "checked") Then
                                                speak_to_phone = True
                                            ElseIf (sValue2.Trim.ToLower = "unchecked") Then
                                                speak_to_phone = False
                                            End If
                                        End If

                                    Case "SpeakText"
                                        speak_string = sValue2
                                    Case "WaitFinish"
                                        ' Set audio_wait
                                        If (sValue2 IsNot Nothing) Then
                                            If (sValue2.Trim.ToLower = "checked") Then
                                                audio_wait = True
                                            ElseIf (sValue2.Trim.ToLower = "unchecked") Then
                                                audio_wait = False
                                            End If
                                        End If

                                    Case "SpeakFile"
                                        If (sValue2 IsNot Nothing) Then
                                            If (sValue2.Trim.ToLower = "checked") Then
                                                SpeakFile = True
                                            ElseIf (sValue2.Trim.ToLower = "unchecked") Then
                                                SpeakFile = False
                                            End If
                                        End If

                                    Case "SpeakFileName"
                                        ' A path starting with a separator is taken as relative to
                                        ' the base directory: "/scripts/a.txt" becomes that
                                        ' directory's FullName followed by "scripts/a.txt".
                                        SpeakFileName = sValue2.Trim
                                        If (sValue2.StartsWith("\") Or sValue2.StartsWith("/")) Then
                                            Dim hsdir As DirectoryInfo = Nothing
                                            hsdir = New DirectoryInfo(Global_Utils.FixPath("/"))
                                            SpeakFileName = hsdir.FullName + SpeakFileName.Substring(1)
                                        End If

                                        Try
                                            ' A missing file only adds a message; the path is
                                            ' still stored, and ActionConfigured will report the
                                            ' action as not configured while the file is absent.
                                            If (Not File.Exists(SpeakFileName)) Then
                                                stb.Append("The file " & HttpUtility.HtmlEncode(SpeakFileName) & " does not exist.")
                                            End If
                                        Catch ex As Exception

                                        End Try

                                End Select
                            End If
                        Next
                    End If
                End If

            Catch ex As Exception
                Call WriteMon("Error", "Exception in Speak Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in Speak Action/Process Post UI: " & ex.Message)
            End Try

            Dim sError As String = stb.ToString
            If sError Is Nothing Then sError = ""
            ' The Host:Instance notice is shown only when there is no other message, so errors
            ' take precedence.
            If String.IsNullOrEmpty(sError) And RebuildSCList Then
                sError = "One or more of your Speaker client entries was modified to be in Host:Instance format."
            End If

            ProcessPostUI = sError
        End Function

        Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
            ' Returns exactly what FormatUI produces.
            Return FormatUI()
        End Function

        ''' <summary>
        ''' Builds the HTML summary: what is spoken (or a red error phrase when nothing valid is
        ''' set), then the destinations, then the wait and phone options; text and paths are
        ''' HTML-encoded.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
            Dim stb As New StringBuilder
            Dim first As Boolean = False
            Try
                stb.Append("Speak ")
                If speak_string Is Nothing Then speak_string = ""
                If SpeakFile Then
                    If String.IsNullOrEmpty(SpeakFileName) Then
                        stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No File Set To Be Spoken)</font>")
                    Else
                        ' The file's existence is checked each time the summary is built, so a
                        ' deleted file shows as "File To Speak Not Found".
                        If Not File.Exists(SpeakFileName) Then
                            stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(File To Speak Not Found:" & HttpUtility.HtmlEncode(SpeakFileName) & ")</font>")
                        Else
                            stb.Append("the contents of file: " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(SpeakFileName) & "</font>")
                        End If
                    End If
                Else
                    If (String.IsNullOrEmpty(speak_string)) Then
                        stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(Nothing Set To Speak)</font>")
                    Else
                        stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(speak_string) & "</font>")
                    End If
                End If

                If (SCList IsNot Nothing AndAlso SCList.Count > 0) Then
                    stb.Append("<br>" & vbCrLf & Web_UI_Util.AddNBSP(6) & "To:&nbsp;")
                    For Each sc In SCList
                        If (sc IsNot Nothing) Then
                            ' The first client sits on the "To:" line after six spaces; each later
                            ' one starts a new line indented by twelve so the names line up in a
                            ' column.
                            If Not first Then
                                stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                                stb.Append(SCString(sc))
                                stb.Append("</font>")
                                first = True
                            Else
                                stb.Append("<br>" & vbCrLf & Web_UI_Util.AddNBSP(12))
                                stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                                stb.Append(SCString(sc))
                                stb.Append("</font>")
                            End If
                        End If
                    Next
                End If

                ' "And" is written once if either option is active; with both active the result
                ' reads "And Wait for Speaking To Finish and also Do Not Speak out the Phone...".
                If audio_wait Or Not speak_to_phone Then
                    stb.Append("<br>" & vbCrLf & Web_UI_Util.AddNBSP(6) & "And ")
                End If
                If (audio_wait) Then
                    stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Option"))
                    stb.Append("Wait for Speaking To Finish")
                    stb.Append("</font>")
                End If

                If (Not speak_to_phone) Then
                    If (audio_wait) Then
                        stb.Append(" and also ")
                    End If
                    stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Option"))
                    stb.Append("Do Not Speak out the Phone if this Event is Triggered by Phone")
                    stb.Append("</font>")
                End If

            Catch ex As Exception
                Call WriteMon("Error", "Exception in Speak Action/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in Speak Action/Format UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        ''' <summary>
        ''' Returns the file's text as pieces to speak one by one, or Nothing when the path is
        ''' Nothing, the file is missing, or the file is empty.
        ''' </summary>
        Private Function GetSpeakFileContents() As String()
            Dim sResults As New List(Of String)

            If SpeakFileName Is Nothing OrElse Not File.Exists(SpeakFileName) Then Return Nothing
            Dim sFile As String = My.Computer.FileSystem.ReadAllText(SpeakFileName)
            Dim ext As String = Path.GetExtension(SpeakFileName).ToLower
            If sFile Is Nothing OrElse sFile.Length < 1 Then Return Nothing
            Dim sAr As String()
            Dim bByPeriod As Boolean = False
            ' The delimiter is chosen in order CRLF, then CR, then LF, so a file containing any
            ' CRLF is split only on CRLF and any lone LF stays inside its line.
            If sFile.Contains(vbCrLf) Then
                sAr = Split(sFile, vbCrLf)
            ElseIf sFile.Contains(vbCr) Then
                sAr = Split(sFile, vbCr)
            ElseIf sFile.Contains(vbLf) Then
                sAr = Split(sFile, vbLf)
            Else
                ' With no line breaks the text is split at periods and a period is added back to
                ' each piece: "Hello. World" gives "Hello." and " World.".
                sAr = Split(sFile, ".")
                bByPeriod = True
            End If
            If sAr Is Nothing OrElse sAr.Length < 1 Then Return Nothing
            For Each s In sAr
                ' Blank or whitespace-only pieces are dropped, so blank lines and a trailing
                ' period produce no empty speech call.
                If s IsNot Nothing AndAlso Not String.IsNullOrEmpty(s.Trim) Then
                    If bByPeriod Then
                        sResults.Add(s & ".")
                    Else
                        sResults.Add(s)
                    End If
                End If
            Next

            Return sResults.ToArray()
        End Function

        ''' <summary>
        ''' Runs the action: returns False if the owning event cannot be found or an exception
        ''' occurs, and True otherwise, including when a file yields nothing to speak.
        ''' </summary>
        Public Function Handle(Phone_Line As Integer) As Boolean
            Dim TempEvent As EventClass = Nothing
            Try
                TempEvent = EventManager.GetEvent(evRef)
            Catch ex As Exception
                TempEvent = Nothing
            End Try

            ' Without the owning event the logging setting cannot be read, so nothing is spoken.
            If TempEvent Is Nothing Then
                Call WriteMon("Error", "Could not find the event referenced with evRef=" & evRef.ToString & ", cannot process Speak action.", "", 0, "HomeSeer", 0, True)
                Return False
            End If

            Dim LogIt As Boolean = True
            ' The event's EVNO_LOG flag turns off logging of the spoken text.
            If TempEvent.MiscCheck(evMISC.EVNO_LOG) Then LogIt = False

            Try
                Dim ClientsSpecified As Boolean = True
                If Not SCList Is Nothing AndAlso SCList.Count > 0 Then
                    ClientsSpecified = True
                Else
                    ClientsSpecified = False
                End If

                ' With no clients chosen, file lines go to destination "*:*" while plain text goes
                ' to an empty destination; Exit Try then skips the client path and falls through
                ' to Return True.
                If (Not ClientsSpecified) Then
                    If SpeakFile Then
                        Dim sAr As String() = GetSpeakFileContents()
                        If sAr IsNot Nothing AndAlso sAr.Count > 0 Then
                            For Each s In sAr
                                If s IsNot Nothing AndAlso Not String.IsNullOrEmpty(s.Trim) Then gSpeech.speakdev(0, s, audio_wait, "*:*", LogIt, False)
                            Next
                        End If

                    Else
                        gSpeech.speakdev(0, speak_string, audio_wait, "", LogIt, False)
                    End If
                    Exit Try
                End If
                Dim sClients As String = ""
                For Each sc In SCList
                    If sc IsNot Nothing Then
                        If String.IsNullOrEmpty(sClients) Then
                            sClients = sc.Host.Trim & ":" & sc.Instance.Trim
                        Else
                            sClients = sClients & "," & sc.Host.Trim & ":" & sc.Instance.Trim
                        End If
                    End If
                Next

                ' Each file piece is a separate speakdev call with the same wait flag and
                ' destinations, so with audio_wait set each piece is waited on in turn.
                If SpeakFile Then
                    Dim sAr As String() = GetSpeakFileContents()

                    If sAr IsNot Nothing AndAlso sAr.Count > 0 Then
                        For Each s In sAr
                            If s IsNot Nothing AndAlso Not String.IsNullOrEmpty(s.Trim) Then gSpeech.speakdev(0, s, audio_wait, sClients, LogIt, False)
                        Next
                    End If
                Else
                    gSpeech.speakdev(0, speak_string, audio_wait, sClients, LogIt, False)
                End If

            Catch ex As Exception
                ' Any failure while speaking is logged with the event's name and reported as
                ' False.
                Call WriteMon("Error", "Exception processing SPEAK action in event " & EventName(evRef) & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Appends the given client as it is, with no duplicate or Nothing check, creating SCList
        ''' first if needed; all exceptions are swallowed.
        ''' </summary>
        Friend Sub AddDestination(ByVal sClient As clsSpeakerClientInfo)
            Try
                Try
                    If SCList Is Nothing Then SCList = New List(Of clsSpeakerClientInfo)
                    SCList.Add(sClient)
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Parses a comma-separated destination string into SCList entries, appending to whatever
        ''' is already there without removing duplicates; empty or all-space input adds nothing.
        ''' </summary>
        Friend Sub AddDestination(ByVal sDest As String)
            If String.IsNullOrEmpty(sDest) Then Exit Sub
            If String.IsNullOrEmpty(sDest.Trim) Then Exit Sub
            Dim sList As New List(Of String)

            If sDest.Contains(",") Then
                Dim sAr As String() = Split(sDest, ",")
                If sAr Is Nothing Then Exit Sub
                For Each s In sAr
                    If s IsNot Nothing AndAlso Not String.IsNullOrEmpty(s.Trim) Then
                        sList.Add(s)
                    End If
                Next
            Else
                sList.Add(sDest)
            End If

            If sList Is Nothing OrElse sList.Count < 1 Then Exit Sub

            Dim sc As clsSpeakerClientInfo
            If SCList Is Nothing Then SCList = New List(Of clsSpeakerClientInfo)
            For Each s In sList
                If s IsNot Nothing AndAlso Not String.IsNullOrEmpty(s.Trim) Then
                    ' Items with a colon are split into host, instance and an optional third part;
                    ' "hostA:2:HST" gives host "hostA", instance "2" and HSTouch True, since the
                    ' third part is compared trimmed and lower-cased.
                    If s.Contains(":") Then
                        Dim sAr As String() = Split(s, ":")
                        If sAr.Length < 2 Then Exit Sub

                        sc = New clsSpeakerClientInfo
                        sc.Host = sAr(0).Trim
                        sc.Instance = sAr(1).Trim
                        If (sAr.Length > 2) Then
                            If sAr(2).Trim.ToLower = "hst" Then
                                sc.HSTouch = True
                            End If
                        End If
                        SCList.Add(sc)
                    Else
                        ' A bare host such as "hostB" gets instance "*", so it is later sent as
                        ' "hostB:*".
                        sc = New clsSpeakerClientInfo
                        sc.Host = s.Trim
                        sc.Instance = "*"
                        SCList.Add(sc)
                    End If
                End If
            Next
        End Sub


    End Class
End Namespace
