' Plays an audio file as an event action, optionally limited to chosen speaker clients and
' optionally waiting for playback to finish. BuildUI renders the editor HTML from the public
' fields. ProcessPostUI parses the posted form back into those same fields and copies a successful
' upload into the Media folder under gExePath. FormatUI renders a read-only summary, and Handle
' passes the file and a comma-joined host:instance list to gSpeech.PlayWavFile. file_to_play is
' shared by all of these and may hold an absolute path or one relative to gExePath or
' gExePath\Media; BuildUI and FormatUI rewrite an absolute path under gExePath into relative form
' as a side effect.
Imports System.ComponentModel
Imports System.Web
Imports Newtonsoft.Json

Namespace Classes
    <Serializable()> Public Class EvACT_PLAYAUDIOFILE
        Implements EvAct_BASE

        Private mvarevref As Integer
        Private mvaraction_order As Integer
        Private mvarTriggerGroupID As Short
        ''' <summary>
        ''' Bit mask of evActMISC flags, combined and tested only through Misc_Set, Misc_Clear,
        ''' MiscCheck and the Misc property.
        ''' </summary>
        Private mvar_aMisc As UInt32
        Private mvarActionAdvanced As Boolean
        Private mvarGlobal As Boolean

        ''' <summary>
        ''' Data serialized before these fields existed deserializes without error, and formatter
        ''' deserialization does not run field initializers, so these can come back as False or
        ''' Nothing. That is why readers below guard file_to_play and SCList against Nothing.
        ''' </summary>
        <Runtime.Serialization.OptionalField(VersionAdded:=2)> Public play_to_phone As Boolean = True
        <Runtime.Serialization.OptionalField(VersionAdded:=2)> Public file_to_play As String = ""
        ''' <summary>
        ''' Selected speaker clients. A Nothing or empty list makes Handle pass an empty client
        ''' string, which its own comment marks as any and all.
        ''' </summary>
        <Runtime.Serialization.OptionalField(VersionAdded:=2)> Public SCList As List(Of clsSpeakerClientInfo)
        ''' <summary>
        ''' When True, Handle asks PlayWavFile to wait until playback ends, and FormatUI adds the
        ''' wait note.
        ''' </summary>
        <Runtime.Serialization.OptionalField(VersionAdded:=2)> Public audio_wait As Boolean

        Private mvarMessage As String = ""

        Public Sub New()
        End Sub

        <JsonIgnore()>
        Public Property UIMessage As String Implements EvAct_BASE.UIMessage
            Get
                ' Normalizes a Nothing left by deserialization, so callers always get a string.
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

        Public Property GlobalAction() As Boolean
            Get
                Return mvarGlobal
            End Get
            Set(value As Boolean)
                mvarGlobal = value
            End Set
        End Property
        ''' <summary>
        ''' Clears the existing list instance in place rather than replacing it, and creates one
        ''' only when none exists.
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
        ''' Matches on the joined "host:instance" text, which is exact and case-sensitive, so an
        ''' entry with Instance "*" matches only a requested instance of "*". If SCList is Nothing,
        ''' the loop throws, the exception is swallowed, and the result is False.
        ''' </summary>
        Public Function IsSpeakerSelected(ByVal host As String, ByVal instance As String) As Boolean
            Try
                For Each SpeakerHost As clsSpeakerClientInfo In SCList
                    If SpeakerHost.Host & ":" & SpeakerHost.Instance = host & ":" & instance Then
                        Return True
                    End If
                Next
            Catch ex As Exception

            End Try
            Return False
        End Function
        Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
            Get
                Return "Play an Audio File"
            End Get
        End Property

        ''' <summary>
        ''' Tests the bitwise And of the mask and the flag, where any nonzero result counts as True.
        ''' For example, a mask of 5 checked with 4 gives 4 and True; checked with 2 it gives 0 and
        ''' False.
        ''' </summary>
        Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            If (mvar_aMisc And CheckMisc) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Or turns on the given bits and leaves every other flag as it was.
        ''' </summary>
        Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
            mvar_aMisc = mvar_aMisc Or Misc
        End Sub
        ''' <summary>
        ''' And with the complement turns off only the given bits.
        ''' </summary>
        Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
            mvar_aMisc = mvar_aMisc And (Not Misc)
        End Sub

        ''' <summary>
        ''' Replaces the whole mask at once, unlike Misc_Set and Misc_Clear, which change single
        ''' flags.
        ''' </summary>
        Public Property Misc() As UInt32 Implements EvAct_BASE.Misc
            Get
                Misc = mvar_aMisc
            End Get
            Set(ByVal Val As UInt32)
                mvar_aMisc = Val
            End Set
        End Property
        Public Property evRef() As Integer Implements EvAct_BASE.evRef
            Get
                evRef = mvarevref
            End Get
            Set(ByVal Val As Integer)
                mvarevref = Val
            End Set
        End Property
        ''' <summary>
        ''' With IgnoreAndPopulate, Json.NET leaves the property out when it equals the DefaultValue
        ''' of 0, and sets it to 0 when it is missing on read.
        ''' </summary>
        <DefaultValue(0)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
            Get
                Action_Order = mvaraction_order
            End Get
            Set(ByVal Val As Integer)
                mvaraction_order = Val
            End Set
        End Property
        Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
            Get
                Return ACTION_TYPE.ACTION_WAVE_FILE
            End Get
        End Property
        ''' <summary>
        ''' The getter returns True whatever is assigned, so BuildUI always takes its branch that
        ''' shows speaker clients and the wait checkbox.
        ''' </summary>
        Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                Return True ' ALWAYS
            End Get
            Set(value As Boolean)
                ' do nothing
            End Set
        End Property

        ''' <summary>
        ''' Reading this property also writes the ACTION_CONFIGURED flag into Misc, so checking it
        ''' has a side effect. A blank or Nothing file_to_play is never configured.
        ''' </summary>
        Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                Dim RetVal As Boolean = False

                If file_to_play Is Nothing Then
                    RetVal = False
                Else
                    If String.IsNullOrEmpty(file_to_play.Trim) Then
                        RetVal = False
                    ElseIf FixPath(file_to_play.ToLower.Trim).StartsWith(FixPath(gExePath.ToLower.Trim)) Then
                        If IO.File.Exists(FixPath(file_to_play.Trim)) Then
                            RetVal = True
                        Else
                            RetVal = False
                        End If
                    Else
                        ' Otherwise tries the name relative to gExePath, then as given, then
                        ' relative to gExePath\Media. For example, with gExePath "C:\HS", the
                        ' value "door.wav" is found as C:\HS\Media\door.wav.
                        If IO.File.Exists(FixPath(gExePath & "\" & file_to_play.Trim)) Then
                            RetVal = True
                        Else
                            If IO.File.Exists(FixPath(file_to_play.Trim)) Then
                                RetVal = True
                            Else
                                If IO.File.Exists(FixPath(gExePath & "\Media\" & file_to_play.Trim)) Then
                                    RetVal = True
                                Else
                                    RetVal = False
                                End If
                            End If
                        End If
                    End If
                End If

                ' Keeps the stored flag in step with the result of this check.
                If RetVal Then
                    Misc_Set(evActMISC.ACTION_CONFIGURED)
                Else
                    Misc_Clear(evActMISC.ACTION_CONFIGURED)
                End If

                Return RetVal
            End Get
        End Property
        ''' <summary>
        ''' The sUnique suffix on every control name keeps each action's controls distinct on the
        ''' page; ProcessPostUI later decodes these names to match them to an action ID. Any
        ''' exception is logged, and its message is appended to whatever HTML was built so far.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
            Dim stb As New Text.StringBuilder
            Try

                Dim dd_act As New clsJQuery.jqFileUploader("PlayFileUpload" & sUnique, "Events")
                If GlobalAction Then
                    dd_act.values.Add("GlobalAct" & sUnique, CInt(Action_Type).ToString) ' tag to identify this event in post back
                    dd_act.values.Add("GlobalActTHENNEVER" & sUnique, IIf(MiscCheck(evActMISC.DISABLED), "never", "then")) ' tag to identify this event in post back
                Else
                    dd_act.values.Add("Act" & sUnique, CInt(Action_Type).ToString) ' tag to identify this event in post back
                    dd_act.values.Add("ActTHENNEVER" & sUnique, IIf(MiscCheck(evActMISC.DISABLED), "never", "then")) ' tag to identify this event in post back
                End If
                dd_act.label = "Upload a File"

                dd_act.acceptFiles = "audio/*"
                dd_act.allowMultipleFiles = False

                Dim Loaded As Boolean = False

                ' check for previously uploaded file
                Dim fileSelector As New clsJQuery.jqLocalFileSelector("PlayFileName" & sUnique, "Events", True)
                If Not file_to_play Is Nothing AndAlso Not String.IsNullOrEmpty(file_to_play.Trim) Then
                    ' A path under gExePath is shortened in place: Mid is 1-based, so starting at
                    ' gExePath.Length + 2 skips the directory and its separator. For example,
                    ' "C:\HS\Media\door.wav" with gExePath "C:\HS" starts at position 7 and
                    ' becomes "Media\door.wav".
                    If file_to_play.Trim.ToLower.StartsWith(gExePath.ToLower) Then
                        ' previously uploaded
                        If IO.File.Exists(file_to_play.Trim) Then
                            Loaded = True
                            file_to_play = Mid(file_to_play.Trim, gExePath.Length + 2)
                        End If
                    Else
                        ' For a path not under gExePath, either the exe-relative or the as-given
                        ' form existing marks the file as loaded; the stored value is left
                        ' unchanged.
                        If IO.File.Exists(FixPath(gExePath & "\" & file_to_play.Trim)) Then
                            Loaded = True
                        End If
                        If IO.File.Exists(FixPath(file_to_play.Trim)) Then
                            Loaded = True
                        End If
                    End If
                End If
                ' Converts the Media folder into a slash path without the drive for the file
                ' selector. "C:\HS\Media" contains ":\", becomes "/HS\Media", and then
                ' "/HS/Media". ProcessPostUI puts the drive back when the selection is posted.
                fileSelector.path = gExePath & "\Media"
                If fileSelector.path.Contains(":\") Then
                    fileSelector.path = "/" & fileSelector.path.Substring(3)
                End If
                fileSelector.path = fileSelector.path.Replace("\", "/")


                ' The current file is shown only when one of the existence checks above succeeded.
                If Loaded Then
                    stb.Append("Current: " & HTML_Font("", "", "event_Txt_Selection") & file_to_play.Trim & "</font>" & AddNBSP(4))
                    stb.Append("<br>" & vbCrLf)
                End If
                stb.Append("Browse: ")
                stb.Append(fileSelector.Build)
                stb.Append("<br>" & vbCrLf)

                stb.Append("<br>" & vbCrLf)
                stb.Append("Or: " & dd_act.Build)
                stb.Append("<br>" & vbCrLf)

                ' see if we should be in advanced mode for this action
                If SCList IsNot Nothing AndAlso SCList.Count > 0 Then
                    ActionAdvancedMode = True ' selections are made, so advanced mode required
                End If
                If audio_wait = True Then
                    ActionAdvancedMode = True ' selections are made, so advanced mode required
                End If
                If play_to_phone = False Then
                    ActionAdvancedMode = True ' selections are made, so advanced mode required
                End If

                ' Always True, because of how ActionAdvancedMode is defined, so the speaker-client
                ' list and wait checkbox are always rendered.
                If ActionAdvancedMode Then
                    stb.Append("<br /><b>Choose speaker clients:</b> ")
                    stb.Append(GetSCList(sUnique, True, SCList))
                    stb.Append("<br>" & vbCrLf)
                    Dim d_wait As New clsJQuery.jqCheckBox("WaitFinish" & sUnique, "", "Events", True, True)

                    ' The checkbox posts back as WaitFinish with "checked" or "unchecked", which
                    ' ProcessPostUI reads.
                    d_wait.checked = audio_wait
                    stb.Append(d_wait.Build & "&nbsp;Wait for Audio to Finish")

                Else

                    ' add advanced button
                    stb.Append("<br>" & vbCrLf)
                    stb.Append(eventsPageBuilder.AddAdvancedButton("AdvancedModeA_", ActionAdvancedMode, evRef.ToString, True))

                End If

            Catch ex As Exception
                WriteMon("Error", "Exception in Play Audio File Action/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in Play Audio File Action/Build UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function
        ''' <summary>
        ''' Data is a URL-encoded form. Only keys whose decoded control info matches ActionID are
        ''' applied to this action's fields. The result is error HTML, a format notice, or an empty
        ''' string when there is nothing to report, and an empty Data returns at once.
        ''' </summary>
        Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
            If StringIsNullOrEmpty(Data) Then Return ""

            Dim stbErrors As New Text.StringBuilder

            Dim ctl As eventsPageBuilder.EventWebControlInfo
            Dim bModified As Boolean = False
            Dim sTemps As New List(Of clsSpeakerClientInfo)
            Dim sTemp As clsSpeakerClientInfo
            Dim bUploadOK As Boolean = False
            Dim bUploadSuccess As Boolean = False
            Dim sTempFileName As String = ""
            Dim sFinalFileName As String = ""

            Try
                Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(Data)

                Dim key As String
                Dim value As String
                If parts IsNot Nothing AndAlso parts.Count > 0 Then

                    For ptr As Integer = 0 To parts.Count - 1
                        key = parts.GetKey(ptr)
                        ' If a key is repeated, NameValueCollection returns its values joined by
                        ' commas.
                        value = parts.Item(key).Trim

                        If key.Trim = "id" Then Continue For

                        ctl = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                        ' Keys that cannot be decoded or that belong to another action or trigger
                        ' on the same page are skipped.
                        If Not (ctl.Decoded AndAlso ctl.TriggerORActionID = ActionID) Then Continue For

                        Select Case ctl.Name_or_ID
                            ' An upload arrives as several keys told apart by Additional: status,
                            ' the temporary file path, and the user's original file name. They are
                            ' only collected here; the copy runs after the loop, so key order does
                            ' not matter.
                            Case "PlayFileUpload"
                                bUploadOK = True
                                Select Case ctl.Additional.Trim.ToLower
                                    Case "status"
                                        If value.Trim.ToLower <> "success" Then
                                            Continue For
                                        Else
                                            bUploadSuccess = True
                                            Continue For
                                        End If
                                    Case "file"
                                        sTempFileName = value.Trim
                                        Continue For
                                    Case "original_file"
                                        sFinalFileName = value.Trim
                                        Continue For
                                    Case Else
                                        Continue For
                                End Select
                            ' Only "checked" or "unchecked" change the flag; any other value
                            ' leaves it as it was.
                            Case "WaitFinish"
                                If value.Trim.ToLower = "checked" Then
                                    audio_wait = True
                                ElseIf value.Trim.ToLower = "unchecked" Then
                                    audio_wait = False
                                End If
                            Case "PlayPhone"
                                If value.Trim.ToLower = "checked" Then
                                    play_to_phone = True
                                ElseIf value.Trim.ToLower = "unchecked" Then
                                    play_to_phone = False
                                End If
                            ' The selector posts a drive-less slash path, as built in BuildUI, so
                            ' the first two characters of gExePath (the drive) are put back. For
                            ' example, "/HS/Media/door.wav" with gExePath "C:\HS" becomes
                            ' "C:/HS/Media/door.wav" before FixPath. An upload handled after the
                            ' loop overrides this value.
                            Case "PlayFileName"
                                If value Is Nothing OrElse String.IsNullOrEmpty(value.Trim) Then Continue For
                                file_to_play = value
                                file_to_play = FixPath(gExePath.Substring(0, 2) & file_to_play)
                                Continue For
                            ' The value is pipe-separated, and each entry is decoded by
                            ' SCStringDecode; undecodable entries are dropped. Entries without ":"
                            ' set bModified, which produces the format notice. The list is then
                            ' replaced wholesale, so an empty value clears the selection.
                            Case "SpeakerClients"
                                If Not value Is Nothing AndAlso Not String.IsNullOrEmpty(value.Trim) Then
                                    Dim sList() As String = Split(value, "|")
                                    If sList IsNot Nothing AndAlso sList.Length > 0 Then
                                        For Each s In sList
                                            sTemp = SCStringDecode(s)
                                            If sTemp IsNot Nothing Then
                                                If s.Contains(":") = False Then bModified = True
                                                sTemps.Add(sTemp)
                                            End If
                                        Next
                                    End If
                                End If
                                If SCList Is Nothing Then
                                    SCList = New List(Of clsSpeakerClientInfo)
                                Else
                                    SCList.Clear()
                                End If
                                For Each sTemp In sTemps
                                    If sTemp Is Nothing Then Continue For
                                    SCList.Add(sTemp)
                                Next

                        End Select

                    Next

                End If

                ' Both the upload key and a "success" status are needed before the temporary file
                ' is touched; a missing temporary file name silently skips the copy.
                If bUploadOK = True And bUploadSuccess = True Then
                    If Not String.IsNullOrEmpty(sTempFileName) Then
                        ' checks
                        sTempFileName = FixPath(sTempFileName)
                        If IO.File.Exists(sTempFileName) Then

                            ' okie-dokie, copy and rename the file
                            Try
                                ' GetFileName keeps only the leaf of the name the client supplied,
                                ' so the copy always lands directly in the Media folder.
                                sFinalFileName = IO.Path.GetFileName(sFinalFileName)
                                If Not IO.Directory.Exists(FixPath(gExePath & "\Media")) Then
                                    IO.Directory.CreateDirectory(FixPath(gExePath & "\Media"))
                                End If
                                ' An existing file with the same name is deleted first, because
                                ' File.Copy without the overwrite flag throws when the target
                                ' exists.
                                If IO.File.Exists(FixPath(gExePath & "\Media\" & sFinalFileName)) Then
                                    IO.File.Delete(FixPath(gExePath & "\Media\" & sFinalFileName))
                                End If
                                IO.File.Copy(sTempFileName, FixPath(gExePath & "\Media\" & sFinalFileName))

                                ' set the file
                                file_to_play = FixPath(gExePath & "\Media\" & sFinalFileName)

                            Catch ex As Exception
                                stbErrors.Append(HTML_Font("", "", "event_Txt_Error") & "The post processing of an uploaded file experienced an exception placing it into the HomeSeer Media directory: </font>" & ex.Message)
                            End Try

                        Else
                            stbErrors.Append(HTML_Font("", "", "event_Txt_Error") & "The file upload succeeded, but the uploaded temporary file was not found.</font>")
                        End If
                    End If
                End If

            Catch ex As Exception
                WriteMon("Error", "Exception in Play Audio File Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stbErrors.Append("Exception in Play Audio File Action/Process Post UI: " & ex.Message)
            End Try


            Dim sRetVal As String = stbErrors.ToString
            If sRetVal Is Nothing Then sRetVal = ""
            ' Errors take precedence, and the notice about reformatted speaker entries is returned
            ' only when there are no errors.
            If String.IsNullOrEmpty(sRetVal) And bModified = True Then
                sRetVal = "One or more of your Speaker client entries was modified to be in Host:Instance format."
            End If

            Return sRetVal
        End Function
        ''' <summary>
        ''' Returns the same summary as FormatUI.
        ''' </summary>
        Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
            Return FormatUI()
        End Function

        ''' <summary>
        ''' Resolves the file in a different order than ActionConfigured: absolute as given, then
        ''' relative to gExePath, then relative to Media. Like BuildUI, it rewrites a path under
        ''' gExePath to relative form in place, so producing the summary changes the stored field.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
            Dim stb As New Text.StringBuilder
            Dim bFileOK As Boolean = False
            Dim bFirstPass As Boolean = False

            Try

                ' verify file
                If Not file_to_play Is Nothing AndAlso Not String.IsNullOrEmpty(file_to_play.Trim) Then
                    ' stored as full path, or relative?  we store FULL path.  if
                    ' someone sends us the file via their program, we
                    ' decode to full path as needed, based on gExePath
                    If file_to_play.Trim.ToLower.StartsWith(gExePath.ToLower) Then
                        ' previously uploaded
                        If IO.File.Exists(file_to_play.Trim) Then
                            bFileOK = True
                            file_to_play = Mid(file_to_play.Trim, gExePath.Length + 2)
                        End If
                    Else
                        ' check that the file exists and is absolute physical path
                        If IO.File.Exists(FixPath(file_to_play.Trim)) Then
                            bFileOK = True
                        Else
                            ' check that the file exists in the HS exe dir
                            If IO.File.Exists(FixPath(gExePath & "\" & file_to_play.Trim)) Then
                                bFileOK = True
                            End If
                            If bFileOK = False Then
                                ' check that the file exists in the Media dir
                                If IO.File.Exists(FixPath(gExePath & "\Media\" & file_to_play.Trim)) Then
                                    bFileOK = True
                                End If
                            End If
                        End If
                    End If
                End If

                stb.Append("Play Audio File: ")
                If bFileOK Then
                    ' file IO checked OK
                    stb.Append(HTML_Font("", "", "event_Txt_Selection") & file_to_play.Trim & "</font>")
                Else
                    stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No File Selected or File Does Not Exist)</font>")
                End If

                ' The first client goes inline after "To:", and each later one goes on its own
                ' indented line. Nothing entries are skipped.
                If SCList IsNot Nothing AndAlso SCList.Count > 0 Then
                    stb.Append("<br>" & vbCrLf & AddNBSP(6) & "To:&nbsp;")
                    For Each sTemp In SCList
                        If sTemp Is Nothing Then Continue For
                        If bFirstPass = False Then
                            stb.Append(HTML_Font("", "", "event_Txt_Selection"))
                            stb.Append(SCString(sTemp))
                            stb.Append("</font>")
                            bFirstPass = True
                        Else
                            stb.Append("<br>" & vbCrLf & AddNBSP(12))
                            stb.Append(HTML_Font("", "", "event_Txt_Selection"))
                            stb.Append(SCString(sTemp))
                            stb.Append("</font>")
                        End If
                    Next
                End If
                ' A line break is added when waiting or when not playing to the phone, but only
                ' the wait case adds text after it.
                If audio_wait = True Or play_to_phone = False Then stb.Append("<br>" & vbCrLf)
                If audio_wait = True Then
                    stb.Append(AddNBSP(8) & "...and wait for playing to finish.")
                End If


            Catch ex As Exception
                WriteMon("Error", "Exception in Play Audio File Action/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in Play Audio File Action/Format UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        Public Function Handle(Phone_Line As Integer) As Boolean
            Try

                Dim sClients As String = ""
                If SCList IsNot Nothing AndAlso SCList.Count > 0 Then
                    For Each SpeakerClient As clsSpeakerClientInfo In SCList
                        If SpeakerClient Is Nothing Then Continue For
                        If String.IsNullOrEmpty(sClients) Then
                            sClients = SpeakerClient.Host.Trim & ":" & SpeakerClient.Instance.Trim
                        Else
                            sClients &= "," & SpeakerClient.Host.Trim & ":" & SpeakerClient.Instance.Trim
                        End If
                    Next
                Else
                    sClients = "" ' any and all
                End If
                gSpeech.PlayWavFile(file_to_play, sClients, -1, -1, audio_wait)
                Return True
            Catch ex As Exception
                WriteMon("Error", "Exception playing an audio file in event " & EventName(evRef) & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Appends the client as given, creating the list if needed. No duplicate or Nothing check
        ''' is made.
        ''' </summary>
        Friend Sub AddDestination(sClient As clsSpeakerClientInfo)
            Try
                Try
                    If SCList Is Nothing Then SCList = New List(Of clsSpeakerClientInfo)
                    SCList.Add(sClient)
                Catch ex As Exception

                End Try
            Catch ex As Exception
            End Try
        End Sub

        Friend Sub AddDestination(sDest As String)

            If String.IsNullOrEmpty(sDest) = False AndAlso String.IsNullOrEmpty(sDest.Trim) = False Then
                Dim sDests As New List(Of String)
                If sDest.Contains(",") Then
                    Dim tDestinations() As String = Split(sDest, ",")
                    If tDestinations Is Nothing Then Exit Sub
                    For Each s In tDestinations
                        ' Blank pieces between commas are dropped; if none remain, nothing is
                        ' added and the list is not created.
                        If s Is Nothing = False AndAlso String.IsNullOrEmpty(s.Trim) = False Then sDests.Add(s)
                    Next
                Else
                    sDests.Add(sDest)
                End If
                Dim sClient As clsSpeakerClientInfo
                If sDests IsNot Nothing AndAlso sDests.Count >= 1 Then
                    If SCList Is Nothing Then SCList = New List(Of clsSpeakerClientInfo)
                    For Each s In sDests
                        If s Is Nothing = False AndAlso String.IsNullOrEmpty(s.Trim) = False Then
                            If s.Contains(":") Then
                                Dim tStr() As String = Split(s, ":")
                                If tStr.Length < 2 Then Exit Sub
                                sClient = New clsSpeakerClientInfo
                                sClient.Host = tStr(0).Trim
                                sClient.Instance = tStr(1).Trim
                                ' Only a third part that equals "hst" after trimming and ignoring
                                ' case sets HSTouch; any later parts are ignored.
                                If tStr.Length > 2 AndAlso tStr(2).Trim.ToLower = "hst" Then sClient.HSTouch = True
                                SCList.Add(sClient)
                            Else
                                sClient = New clsSpeakerClientInfo
                                sClient.Host = s.Trim
                                sClient.Instance = "*"
                                SCList.Add(sClient)
                            End If
                        End If
                    Next
                End If


            End If
        End Sub

    End Class
End Namespace
