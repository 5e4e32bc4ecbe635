' The IVR script runner of a line: the script read by ReadScript (gScriptLines) runs one line per
' tick of the line's script timer (StartTimer, LineTick). ExecuteCommand runs a line's action; an
' action that is done moves the line pointer on (PointerPastRecord), an action that waits re-arms
' CommandTimer (CommandTimeout) and runs again when it expires; HANGUP sets EndScript.
Partial Public Class hspLine

    ''' <summary>Set by HANGUP (or a script error): the script ends and the call is disconnected.</summary>
    Private EndScript As Boolean
    ''' <summary>The wait of the current script line (CommandTimeout); the line runs again once it expires.</summary>
    Private CommandTimer As LineTimer
    ''' <summary>True on the first run of a script line (set by a GOTO or by moving to the line).</summary>
    Private bIgnoreOpen As Boolean
    Private PauseCommands As Boolean
    ''' <summary>The recognised command ID the script tests (WAITVR, CHECKVR); -1 when none.</summary>
    Private lCommandID As Integer = -1
    ''' <summary>DTMFCount when WAITVR last continued, so the next WAITVR waits for new keys.</summary>
    Private nDTMFCount As Integer
    ''' <summary>When the current wait started (WAIT_KEY, WAIT_TIMEOUT, $TIMEOUT).</summary>
    Private dStartTime As Date
    Private cid_address_num As Integer
    Private mb_num As Integer
    ''' <summary>The delay before a script-started ringer rings (START_RING), and its state.</summary>
    Private ManualRingInitiator As LineTimer
    Private bRingStarted As Boolean
    Private HavePlayedRingEvent As Boolean
    ''' <summary>Set by RECORD to a named file: ending that recording makes no mailbox message.</summary>
    Private bDoNotReset As Boolean
    ''' <summary>Recognition stays off while waiting (WAITVR) unless this is set.</summary>
    Private uzWD As Boolean
    Private mScriptLock As New Object

    ''' <summary>
    ''' The contact the script works on (ADDRESS_MATCH, FIRST_ADDRESS/NEXT_ADDRESS): the contact of
    ''' the call whose fields the $ADDRBOOK_ placeholders give (cid_addrbook).
    ''' </summary>
    Private Property curr_cid_address_data As clsContact
        Get
            Return cid_addrbook
        End Get
        Set(value As clsContact)
            cid_addrbook = value
        End Set
    End Property

    ''' <summary>
    ''' The mailbox the script works on (DEFAULT_MAILBOX, FIRST_MAILBOX/NEXT_MAILBOX, CHECKVR): the
    ''' mailbox of the call whose fields the $MAILBOX_ placeholders give (cid_mailbox).
    ''' </summary>
    Private Property mbx As clsMailbox
        Get
            Return cid_mailbox
        End Get
        Set(value As clsMailbox)
            cid_mailbox = value
        End Set
    End Property

    ''' <summary>The messages of FIRST_UNREAD_MESSAGE/FIRST_READ_MESSAGE ($MESSAGE_ placeholders: phonesum).</summary>
    Private Property mb_msg_list As Collection
        Get
            Return phonesum
        End Get
        Set(value As Collection)
            phonesum = value
        End Set
    End Property

    ''' <summary>The place (1-based) of the current message in mb_msg_list (intVoicemsgnum).</summary>
    Private Property read_msg_num As Integer
        Get
            Return intVoicemsgnum
        End Get
        Set(value As Integer)
            intVoicemsgnum = value
        End Set
    End Property

    ''' <summary>
    ''' The wave file a PLAY line names: the current message for $MESSAGE_FILE (marked as read),
    ''' else the file after the action's ":" with placeholders replaced, looked for as given, in the
    ''' program folder and in its phonewaves folder (ExtractFile).
    ''' </summary>
    Private Function ReplaceStrings(ByVal parms As String, ByVal sLine As String) As String
        Try
            Return ExtractFile(parms, sLine)
        Catch ex As Exception
            LogScriptError("No file to play for " & parms & ": " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>The script line that runs next (0-based).</summary>
    Private Property CurrLine As Integer
        Get
            Return gUseScriptLine
        End Get
        Set(value As Integer)
            gUseScriptLine = value
        End Set
    End Property

    ''' <summary>The lines of the running script.</summary>
    Private ReadOnly Property Lines As String()
        Get
            If gScriptLines Is Nothing Then Return New String() {}
            Return gScriptLines
        End Get
    End Property

    ''' <summary>The timer of the running script (ENDLOCAL stops it).</summary>
    Private ReadOnly Property curr_scr As ScriptTimer
        Get
            Return gRunningScript
        End Get
    End Property

    ''' <summary>
    ''' Played sound runs on in the background (PLAY_BACKGROUND, SPEAK_BACKGROUND): the script does
    ''' not wait for it before its next line.
    ''' </summary>
    Private Property IVRPlayBackGround As Boolean
        Get
            Return gInternalPlayOn
        End Get
        Set(value As Boolean)
            gInternalPlayOn = value
        End Set
    End Property

    ''' <summary>The wave that is played loops (PLAY_BACKGROUND_LOOP).</summary>
    Private Property bDoNotWait As Boolean
        Get
            Return mLoopWave
        End Get
        Set(value As Boolean)
            mLoopWave = value
            Try
                If gdriver IsNot Nothing Then gdriver.IsWaveLooping = value
            Catch ex As Exception
            End Try
        End Set
    End Property
    Private mLoopWave As Boolean

    ''' <summary>Makes the current script line wait ms before it runs again.</summary>
    Private Sub CommandTimeout(ByVal ms As Integer)
        CommandTimer.Start(ms)
    End Sub

    ''' <summary>The current line is done: the next line runs on the next tick.</summary>
    Private Sub PointerPastRecord()
        CurrLine += 1
        bIgnoreOpen = True
        CommandTimer.Stop()
    End Sub

    ''' <summary>A blank or comment line: it is passed over.</summary>
    Private Sub SkipLine()
        PointerPastRecord()
    End Sub

    Private Sub DoProcess(ByVal sLine As String, ByVal xLine As Integer)
        ExecuteCommand(sLine, xLine)
    End Sub

    ''' <summary>Logs an error of the running script and ends it (the line would only fail again).</summary>
    Private Sub LogScriptError(ByVal msg As String)
        WriteMon("Error", "Phone line " & gLineName & ", IVR script line " & (CurrLine + 1).ToString & ": " & msg, "", 0, "", 0, True)
        script_exec_error = True
        EndScript = True
    End Sub

    ''' <summary>
    ''' Runs one step of the script. A script just read starts at its first line. It ends when a
    ''' line set EndScript (HANGUP, an error), when ProcessLine stopped it, or past its last line;
    ''' an ended script disconnects an external call (an internal call waits for the handset).
    ''' </summary>
    Private Sub RunScript()
        SyncLock mScriptLock
            Try
                If Not gRunningScript.Enabled Then Exit Sub
                If gScripts IsNot gScriptLines Then
                    ' a new script was read
                    gScripts = gScriptLines
                    bIgnoreOpen = True
                    EndScript = False
                    gStopRunningScript = False
                    script_exec_error = False
                    CommandTimer.Stop()
                End If
                If gScriptLines Is Nothing Then
                    WriteMon("Error", "Phone line " & gLineName & " has no IVR script to run", "", 0, "", 0, True)
                    EndScript = True
                End If
                If Not EndScript AndAlso Not gStopRunningScript Then
                    If CommandTimer.Enabled AndAlso Not CommandTimer.Expired Then Exit Sub
                    If CurrLine > UBound(gScriptLines) Then
                        EndScript = True
                    Else
                        gScriptLine = CurrLine + 1
                        ProcessLine(CurrLine)
                    End If
                End If
                If EndScript Or gStopRunningScript Then
                    EndScript = False
                    gStopRunningScript = False
                    gRunningScript.Enabled = False
                    gFollowingScript.Enabled = False
                    If gIVRDebug = 1 Then WriteMon("Phone Line " & gLineNumber.ToString, "IVR script ended", "", 0, "", 0, True)
                    If gLineStatus = line_status_values.LINE_CONNECTED AndAlso Not (gInternalCall AndAlso gHandsetOffHook) Then
                        DisconnectLine(False, False)
                    End If
                End If
            Catch ex As Exception
                WriteMon("Error", "Running the IVR script on phone line " & gLineName & ": " & ex.Message, "", 0, "", 0, True)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stops the script of the call and forgets its state (ForceDisconnect resets the line with it):
    ''' the line pointer (unless keep_position), the mailbox, contact and messages the script chose
    ''' (unless keep_variables), and the per-call state of the line. A message being recorded is
    ''' kept when it is long enough.
    ''' </summary>
    Private Sub ResetScript(ByVal keep_position As Boolean, ByVal keep_variables As Boolean)
        If gWavFilename <> "" Then EndRecord(False, False)
        gRunningScript.Enabled = False
        gFollowingScript.Enabled = False
        EndScript = False
        gStopRunningScript = False
        gSkipCalled = False
        gCurScript = ""
        PauseCommands = False
        CommandTimer.Stop()
        bIgnoreOpen = True
        IVRPlayBackGround = False
        bDoNotWait = False
        If Not keep_position Then
            CurrLine = 0
            gScripts = Nothing
        End If
        If Not keep_variables Then
            mbx = Nothing
            mb_num = 0
            mb_msg_list = Nothing
            read_msg_num = 0
            curr_cid_address_data = Nothing
            cid_address_num = 0
            giNoResponseTimeOut = 0
        End If
        ResetCallState()
    End Sub

    ''' <summary>Compares two numbers (Val of each) with "=", "&lt;&gt;", "&lt;" or "&gt;"; any other operator is False.</summary>
    Private Function CompareNumbers(ByVal value As Object, ByVal comparator As String, ByVal comparand As Object) As Boolean
        Dim a As Double = Val(CStr(value))
        Dim b As Double = Val(CStr(comparand))
        Select Case comparator
            Case "=" : Return a = b
            Case "<>" : Return a <> b
            Case "<" : Return a < b
            Case ">" : Return a > b
            Case Else : Return False
        End Select
    End Function

    ''' <summary>
    ''' The value an IF compares with: a script variable ($VARn) gives its value, other text has its
    ''' $ placeholders replaced.
    ''' </summary>
    Private Function EvaluateIFTarget(ByVal target As String) As String
        If target Is Nothing Then Return ""
        Dim t As String = target.Trim
        If t.StartsWith("$VAR") AndAlso IsNumeric(Mid(t, 5)) Then
            Dim v As Object = gScriptVariables(Mid(t, 5))
            If v Is Nothing Then Return ""
            Return CStr(v)
        End If
        ReplaceStrings(t)
        Return t
    End Function

End Class
