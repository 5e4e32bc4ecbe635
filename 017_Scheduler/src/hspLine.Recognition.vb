' Builds, caches and loads the speech grammars for a phone line, and acts on whatever command was
' recognized. Both grammar loaders follow the same order: reset the grammar variables, add the
' yes/no, exit, messages, help and per-mailbox "leave a message" commands, close the grammar, then
' copy mBaseVRGrammar into a cache field so later calls just reload that text. gInternalVRLoaded
' and gExternalVRLoaded are always set as opposite values. Recognize_Phone stops listening, then
' branches on mCurHSPEvent to run a voice-command event, remove VR events, or run a plain
' scheduler event by name.
Partial Public Class hspLine

    ''' <summary>
    ''' Mailbox of the caller using the external grammar; LoadExternalVR does nothing while this is
    ''' Nothing, and its attribute bit 4 decides whether HS commands are included.
    ''' </summary>
    Private mCurMailboxUser As clsMailbox

    ''' <summary>
    ''' Set from the text of an event's script action, cut off before the first "(".
    ''' </summary>
    Private mCidNumber As String


    ''' <summary>
    ''' Read right after EndGrammer and copied into the internal or external cache field.
    ''' </summary>
    Private mBaseVRGrammar As String

    ''' <summary>
    ''' Set to True each time PhoneLine_RingStop runs.
    ''' </summary>
    Private mConfirmed As Boolean

    ''' <summary>
    ''' Recognized command id; Recognize_Phone compares it against the VC_* ranges and DV_VC_BASE.
    ''' </summary>
    Private mCurHSPEvent As Integer

    Private mPhoneNumber As String
    Private mRecognizedText As String
    ''' <summary>
    ''' Cached internal grammar text; while empty, LoadInternalVROnStartup rebuilds it.
    ''' </summary>
    Private mInternalVRGrammar As String
    ''' <summary>
    ''' Cached external grammar text; while empty, LoadExternalVR rebuilds it.
    ''' </summary>
    Private mExternalVRGrammar As String
    Private mCurrentCommand As String

    ''' <summary>
    ''' Acts on mCurHSPEvent. The branches are tested in order, so an id that falls in one of the
    ''' named ranges never reaches the plain-event branch, even if it is below DV_VC_BASE.
    ''' </summary>
    Private Sub Recognize_Phone()
        Dim evi2 As Classes.EvACT_SCRIPT
        Dim evb2 As Classes.EvAct_BASE

        ' Listening is stopped first, so the recognizer is idle while the chosen action runs.
        StopListening()

        mCurrentCommand = ""

        If mCurHSPEvent >= VC_EVENT_1 And mCurHSPEvent <= VC_EVENT_4 Then
            fDEBUG_VR("Recognize_Phone: Event 1-4")

            VoiceCommandEventComplex(mPhoneNumber, mCurHSPEvent, mRecognizedText, "", gLineNumber)

        ElseIf mCurHSPEvent >= VC_CANCEL_EV_1 And mCurHSPEvent <= VC_CANCEL_EV_2 Then
            fDEBUG_VR("Recognize_Phone: Cancel Event 1-2")
            RemoveVREvents(mPhoneNumber, mCurHSPEvent, mRecognizedText, "")
        ElseIf mCurHSPEvent = VC_EVENT_5 Then
            fDEBUG_VR("Recognize_Phone: Event 5")
            VoiceCommandEventComplex(mPhoneNumber, mCurHSPEvent, mRecognizedText, "", gLineNumber)

        ElseIf mCurHSPEvent < DV_VC_BASE Then
            fDEBUG_VR("Recognize_Phone: Event (plain)")
            Dim myevent As Classes.EventClass = Nothing
            ' A failed lookup counts the same as a missing event and leads to the monitor message
            ' in the Else branch.
            Try
                myevent = EventManager.GetEvent(mCurHSPEvent)
            Catch ex As Exception
                myevent = Nothing
            End Try

            If Not myevent Is Nothing Then

                Dim foundGlobalAction As Boolean = False
                Try
                    ' Walks every action; each non-empty script overwrites mCidNumber, so the last
                    ' script in the list wins.
                    For Each evb2 In myevent.Actions.GetAll
                        If evb2 IsNot Nothing Then
                            If evb2.Action_Type = Classes.ACTION_TYPE.ACTION_GLOBAL_ACTIONS Then foundGlobalAction = True

                            If evb2.Action_Type = Classes.ACTION_TYPE.ACTION_SCRIPT Then

                                evi2 = Nothing
                                Try
                                    ' Narrowing conversion to the script action type; a failed
                                    ' cast is caught and leaves evi2 as Nothing, so that action is
                                    ' skipped.
                                    evi2 = evb2
                                Catch ex As Exception
                                    evi2 = Nothing
                                End Try
                                If evi2 IsNot Nothing Then
                                    If Not StringIsNullOrEmpty(evi2.Script) Then
                                        mCidNumber = evi2.Script
                                        ' Keeps only the text before the first parenthesis, e.g.
                                        ' "5551234(home)" becomes "5551234"; text with no "(" is
                                        ' kept whole.
                                        If mCidNumber.IndexOf("(") >= 0 Then
                                            mCidNumber = mCidNumber.Substring(0, mCidNumber.IndexOf("("))
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' When a global-actions entry was seen, the same list is scanned again with
                    ' the same rule, so mCidNumber again ends as the last non-empty script.
                    If foundGlobalAction Then
                        For Each evb2 In myevent.Actions.GetAll
                            If evb2 IsNot Nothing Then
                                If evb2.Action_Type = Classes.ACTION_TYPE.ACTION_SCRIPT Then

                                    evi2 = Nothing
                                    Try
                                        evi2 = evb2
                                    Catch ex As Exception
                                        evi2 = Nothing
                                    End Try
                                    If evi2 IsNot Nothing Then
                                        If Not StringIsNullOrEmpty(evi2.Script) Then
                                            mCidNumber = evi2.Script
                                            If mCidNumber.IndexOf("(") >= 0 Then
                                                mCidNumber = mCidNumber.Substring(0, mCidNumber.IndexOf("("))
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If


                    Try
                        ' Runs the event by its name on this line, passing the recognized phone
                        ' text; any exception is swallowed so the call continues.
                        RunSingleEvent(myevent.Name, "", gLineNumber, mPhoneNumber, False)

                    Catch ex As Exception
                    End Try

                    myevent = Nothing

                Catch ex As Exception

                End Try

            Else
                Global_Utils.WriteMon("HSPhone", "Event Voice Recognition could not get an event reference, line " & gLineNumber.ToString & ", VR=" & mPhoneNumber)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns the first mailbox whose attributes include the value 8, or Nothing when no mailbox
    ''' has it.
    ''' </summary>
    Private Function mailboxadmin() As clsMailbox
        On Error Resume Next
        Dim mbox As clsMailbox
        For Each mbox In PhoneApp.MailBoxes
            If ((mbox.attributes And 8) = 8) Then
                Return mbox
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Converts firstValue to Long and compares it with secondValue using oper, e.g. compare("5",
    ''' "&lt;", 10) gives True; any operator other than &lt;, &gt;, &lt;&gt; or = gives False.
    ''' </summary>
    Private Function compare(ByVal firstValue As Object, ByVal oper As String, ByVal secondValue As Object) As Boolean
        On Error Resume Next
        compare = False

        Select Case oper
            Case "<"
                If CLng(firstValue) < secondValue Then compare = True
                Return compare
            Case ">"
                If CLng(firstValue) > secondValue Then compare = True
                Return compare
            Case "<>"
                If CLng(firstValue) <> secondValue Then compare = True
                Return compare
            Case "="
                If CLng(firstValue) = secondValue Then compare = True
                Return compare
            Case Else
                Return compare
        End Select
    End Function


    ''' <summary>
    ''' Ring-stop handler: marks the line as confirmed and counts one more ring.
    ''' </summary>
    Private Sub PhoneLine_RingStop()
        On Error Resume Next

        mConfirmed = True
        mRingCount += 1

    End Sub

    Private Sub LoadInternalVROnStartup()
        On Error Resume Next

        ' The log line is written before the loaded check, so it appears even when nothing is
        ' reloaded.
        WriteMon("Phone Line " & gLineNumber.ToString, "Loading internal Voice Recognition")

        If gInternalVRLoaded Then Exit Sub

        ' A cached grammar is reloaded as-is; the commands are only rebuilt while the cache is
        ' empty.
        If Not mInternalVRGrammar = "" Then
            LoadGrammer(mInternalVRGrammar, False)
            gInternalVRLoaded = True
            gExternalVRLoaded = False
        Else

            ResetGrammarVariables()

            ' HS and autodial commands are included only when their feature flags equal 1.
            If gFeatHSCommands = 1 Then BuildHSCommands()
            If gFeatAutodial = 1 Then BuildDialCommands()

            ' The Nothing check runs first so that Trim is never called on Nothing; blank phrases
            ' fall back to the defaults.
            If gYesPhrase Is Nothing Then gYesPhrase = "+yes ?please"
            If gYesPhrase.Trim = "" Then gYesPhrase = "+yes ?please"

            If gNoPhrase Is Nothing Then gNoPhrase = "+no ?thank ?you"
            If gNoPhrase.Trim = "" Then gNoPhrase = "+no ?thank ?you"

            AddCommand(gYesPhrase, VC_YES)
            AddCommand(gNoPhrase, VC_NO)

            If Not gIntExitCommand = "" Then AddCommand(gIntExitCommand, VC_EXIT)
            If Not gMsgCommand = "" Then AddCommand(gMsgCommand, VC_MESSAGES)
            ' The help command is left out when its phrase is "*".
            If Not gHelpVRCommand = "*" Then AddCommand(gHelpVRCommand, VC_HELP)

            ' leaving a message
            Dim i As Integer = VC_LEAVE_MESSAGE_START
            Dim thismbox As clsMailbox
            ' Mailboxes with attribute value 8 get the generic phrase and the others get one that
            ' includes their user name; each command id is VC_LEAVE_MESSAGE_START plus the mailbox
            ' number, e.g. mailbox 3 maps to start+3.
            For Each thismbox In PhoneApp.MailBoxes
                If ((thismbox.attributes And 8) <> 0) Then
                    AddCommand("leave a message", i + thismbox.Number)
                Else
                    AddCommand("leave a message for " & thismbox.username, i + thismbox.Number)
                End If
            Next

            ' Closes the grammar before mBaseVRGrammar is read into the cache.
            EndGrammer()

            ' store the grammar for later use
            mInternalVRGrammar = mBaseVRGrammar
            LoadGrammer(mInternalVRGrammar, False)
            gInternalVRLoaded = True
            gExternalVRLoaded = False

            Global_Utils.WriteMon("Phone Line " & gLineNumber.ToString, "Finished loading internal Voice Recognition")
        End If


    End Sub

    ''' <summary>
    ''' Same build as the internal grammar, but it needs a current mailbox user, bases HS commands
    ''' on that user's attribute bit 4, and adds no autodial commands.
    ''' </summary>
    Private Sub LoadExternalVR()
        On Error Resume Next

        If mCurMailboxUser Is Nothing Then Exit Sub

        ' Returns early when the external grammar is already marked as loaded, so it is not
        ' reloaded on every call.
        If gExternalVRLoaded Then Exit Sub

        If Not mExternalVRGrammar = "" Then
            LoadGrammer(mExternalVRGrammar, False)
            gExternalVRLoaded = True
            gInternalVRLoaded = False
        Else

            ResetGrammarVariables()

            ' Bit 4 of the caller's mailbox attributes takes the place of the global feature flag
            ' used for the internal grammar.
            If (mCurMailboxUser.attributes And 4) <> 0 Then BuildHSCommands()

            If gYesPhrase Is Nothing Then gYesPhrase = "+yes ?please"
            If gYesPhrase.Trim = "" Then gYesPhrase = "+yes ?please"

            If gNoPhrase Is Nothing Then gNoPhrase = "+no ?thank ?you"
            If gNoPhrase.Trim = "" Then gNoPhrase = "+no ?thank ?you"

            AddCommand(gYesPhrase, VC_YES)
            AddCommand(gNoPhrase, VC_NO)

            If Not gIntExitCommand = "" Then AddCommand(gIntExitCommand, VC_EXIT)
            If Not gMsgCommand = "" Then AddCommand(gMsgCommand, VC_MESSAGES)
            If Not gHelpVRCommand = "*" Then AddCommand(gHelpVRCommand, VC_HELP)

            ' leaving a message
            Dim i As Integer = VC_LEAVE_MESSAGE_START
            Dim thismbox As clsMailbox
            ' Every mailbox gets a leave-message command here as well, not just the caller's own.
            For Each thismbox In PhoneApp.MailBoxes
                If ((thismbox.attributes And 8) <> 0) Then
                    AddCommand("leave a message", i + thismbox.Number)
                Else
                    AddCommand("leave a message for " & thismbox.username, i + thismbox.Number)
                End If
            Next

            EndGrammer()

            ' store the grammar for later use
            mExternalVRGrammar = mBaseVRGrammar
            LoadGrammer(mExternalVRGrammar, False)
            ' Marking external as loaded clears the internal flag, so the next
            ' LoadInternalVROnStartup call reloads its grammar.
            gExternalVRLoaded = True
            gInternalVRLoaded = False

        End If

    End Sub

End Class
