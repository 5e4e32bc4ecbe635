Imports HomeSeerAPI
Imports System.IO
Imports System.Threading
Imports System.Text
Imports MSScriptControl
Imports Scheduler.clsDeviceEnumeration
Imports HomeSeerAPI.Scheduler.PluginTrigger

Partial Public Class hspLine

    'global variables used to keep track of line status
    Dim ccID As Integer 'Connection ID
    Dim VRMode As VR_Mode_for_Dequeue
    Dim CurrentGrammarLoaded As Boolean
    Dim gPhoneLib As PhoneApp
    Dim m_HangUpRequested As Boolean

    Dim LineBusy As Boolean
    Dim mGrammar As String
    Dim mGrammarPhrases As String
    Dim MGrammarOptional As String 'Placeholder for current grammar data with optionals added
    Dim mGrammarHS As StringBuilder
    Dim mCurrentGrammarIndex As Integer
    Dim mLine As line
    Dim m_cooked_phrase As String
    Dim m_Listening As Boolean
    Dim mScriptStarted As Boolean


    Private Sub HandleOutGoingCall()
        Dim AddIndex As Integer
        Dim AddnOption As Integer
        Dim LineSrt As String = ""
        Dim NumToDial As String = ""

        On Error Resume Next


        ' Dialing is refused only when the line is busy and no phone software is installed.
        ' Otherwise a busy line still dials.
        If (LineBusy = True And gPhoneSWInstalled = False) Then
            Speak("Sorry, cannot dial out on external line")


            SpeakWait()
            If gDetailedLogging = True Then WriteMon("Warning", "Cannot dial out when already connected, disconnecting", "", 0, "", 0, True)

            'The dial will fail, the system will hang up...
            m_HangUpRequested = True

        Else
            Dim bPhoneActive As Boolean

            If gPhoneSWInstalled Then
                bPhoneActive = True
            Else
                bPhoneActive = False

            End If
            Dim PA() As String

            ' The second space-separated word holds the encoded address-book index. Val returns 0
            ' for non-numeric text, which matches no range and is handled as a spoken number.
            PA = Split(m_cooked_phrase, " ")
            If PA(1) Is Nothing Then PA(1) = ""
            AddIndex = Val(PA(1).Trim)
            If (gDebug And 1024) Then
                WriteDebugLog("VoiceDial Phone Line " & gLineNumber.ToString & ": Index is set at " & AddIndex.ToString & " From cooked phrase " & m_cooked_phrase, 1024, False, False, False, False, False)
            End If
            ' Each range selects one phone field, and the offset is the entry number. For example,
            ' 200017 dials home_phone of entry 17. The bounds are exclusive, so an exact boundary
            ' such as 201000 matches no range and is treated as a spoken number.
            Err.Clear()
            If (AddIndex > VC_DIAL_START And AddIndex < VC_DIAL_START2) Then 'Main Phone
                AddnOption = AddIndex - VC_DIAL_START

                'have the phone dial the index
                'write a line to the log if we are logging
                If gLogOutgoingCalls = 1 Then


                    WriteMon("Phone Line " & gLineNumber.ToString, "Outgoing Call: " & PhoneApp.AddressBook.Item(AddnOption).FIRST & " " & PhoneApp.AddressBook.Item(AddnOption).LAST & "(" & PhoneApp.AddressBook.Item(AddnOption).home_phone & ")", "", 0, "", 0, True)
                End If
                NumToDial = PhoneApp.AddressBook.Item(AddnOption).home_phone
                If (gPhoneLib.g10DigitDialing = True) Then
                    ' Numbers shorter than 10 characters get the local area code prepended.
                    If Len(NumToDial) < 10 Then NumToDial = gPhoneLib.gLocalAC & NumToDial
                Else 'not in 10 digit dial mode
                    'this will remove the area code.  The modem will handle the phons correctly
                    NumToDial = RemoveAreaCode(NumToDial)
                End If
                DialNumber(NumToDial, bPhoneActive, True)

            ElseIf (AddIndex > VC_DIAL_START2 And AddIndex < VC_DIAL_START_B) Then 'Alternate Phone
                AddnOption = AddIndex - VC_DIAL_START2

                'have the phone dial the index
                'write a line to the log if we are logging
                If gLogOutgoingCalls = 1 Then


                    WriteMon("Phone Line " & gLineNumber.ToString, "Outgoing Call: " & PhoneApp.AddressBook.Item(AddnOption).FIRST & " " & PhoneApp.AddressBook.Item(AddnOption).LAST & "(" & PhoneApp.AddressBook.Item(AddnOption).home_phone_2 & ")", "", 0, "", 0, True)
                End If
                NumToDial = PhoneApp.AddressBook.Item(AddnOption).home_phone_2

                If (gPhoneLib.g10DigitDialing = True) Then
                    If Len(NumToDial) < 10 Then NumToDial = gPhoneLib.gLocalAC & NumToDial
                Else 'not in 10 digit dial mode
                    'this will remove the area code.  The modem will handle the phons correctly
                    NumToDial = RemoveAreaCode(NumToDial)
                End If
                DialNumber(NumToDial, bPhoneActive, True)
            ElseIf (AddIndex > VC_DIAL_START_B And AddIndex < VC_DIAL_START_B2) Then 'Work Phone
                AddnOption = AddIndex - VC_DIAL_START_B

                'have the phone dial the index
                'write a line to the log if we are logging
                If gLogOutgoingCalls = 1 Then


                    WriteMon("Phone Line " & gLineNumber.ToString, "Outgoing Call: " & PhoneApp.AddressBook.Item(AddnOption).FIRST & " " & PhoneApp.AddressBook.Item(AddnOption).LAST & "(" & PhoneApp.AddressBook.Item(AddnOption).business_phone & ")", "", 0, "", 0, True)
                End If
                NumToDial = PhoneApp.AddressBook.Item(AddnOption).business_phone

                If (gPhoneLib.g10DigitDialing = True) Then
                    If Len(NumToDial) < 10 Then NumToDial = gPhoneLib.gLocalAC & NumToDial
                Else 'not in 10 digit dial mode
                    'this will remove the area code.  The modem will handle the phons correctly
                    NumToDial = RemoveAreaCode(NumToDial)
                End If
                DialNumber(NumToDial, bPhoneActive, True)
            ElseIf (AddIndex > VC_DIAL_START_B2 And AddIndex < VC_DIAL_START_C) Then 'Work2 Phone
                AddnOption = AddIndex - VC_DIAL_START_B2

                'have the phone dial the index
                'write a line to the log if we are logging
                If gLogOutgoingCalls = 1 Then


                    WriteMon("Phone Line " & gLineNumber.ToString, "Outgoing Call: " & PhoneApp.AddressBook.Item(AddnOption).FIRST & " " & PhoneApp.AddressBook.Item(AddnOption).LAST & "(" & PhoneApp.AddressBook.Item(AddnOption).business_phone_2 & ")", "", 0, "", 0, True)
                End If
                NumToDial = PhoneApp.AddressBook.Item(AddnOption).business_phone_2

                If (gPhoneLib.g10DigitDialing = True) Then
                    If Len(NumToDial) < 10 Then NumToDial = gPhoneLib.gLocalAC & NumToDial
                Else 'not in 10 digit dial mode
                    'this will remove the area code.  The modem will handle the phons correctly
                    NumToDial = RemoveAreaCode(NumToDial)
                End If
                DialNumber(NumToDial, bPhoneActive, True)
            ElseIf (AddIndex > VC_DIAL_START_C2 And AddIndex < VC_DIALRAW_START) Then '2nd Cell Phone
                AddnOption = AddIndex - VC_DIAL_START_C2

                'have the phone dial the index
                'write a line to the log if we are logging
                If gLogOutgoingCalls = 1 Then


                    WriteMon("Phone Line " & gLineNumber.ToString, "Outgoing Call: " & PhoneApp.AddressBook.Item(AddnOption).FIRST & " " & PhoneApp.AddressBook.Item(AddnOption).LAST & "(" & PhoneApp.AddressBook.Item(AddnOption).cell_phone_2 & ")", "", 0, "", 0, True)
                End If
                NumToDial = PhoneApp.AddressBook.Item(AddnOption).cell_phone_2

                If (gPhoneLib.g10DigitDialing = True) Then
                    If Len(NumToDial) < 10 Then NumToDial = gPhoneLib.gLocalAC & NumToDial
                Else 'not in 10 digit dial mode
                    'this will remove the area code.  The modem will handle the phons correctly
                    NumToDial = RemoveAreaCode(NumToDial)
                End If
                DialNumber(NumToDial, bPhoneActive, True)
            ElseIf (AddIndex > VC_DIAL_START_C And AddIndex < VC_DIAL_START_C2) Then '3rd Cell Phone
                AddnOption = AddIndex - VC_DIAL_START_C

                'have the phone dial the index
                'write a line to the log if we are logging
                If gLogOutgoingCalls = 1 Then


                    WriteMon("Phone Line " & gLineNumber.ToString, "Outgoing Call: " & PhoneApp.AddressBook.Item(AddnOption).FIRST & " " & PhoneApp.AddressBook.Item(AddnOption).LAST & "(" & PhoneApp.AddressBook.Item(AddnOption).cell_phone & ")", "", 0, "", 0, True)
                End If
                NumToDial = PhoneApp.AddressBook.Item(AddnOption).cell_phone

                If (gPhoneLib.g10DigitDialing = True) Then
                    If Len(NumToDial) < 10 Then NumToDial = gPhoneLib.gLocalAC & NumToDial
                Else 'not in 10 digit dial mode
                    'this will remove the area code.  The modem will handle the phons correctly
                    NumToDial = RemoveAreaCode(NumToDial)
                End If
                DialNumber(NumToDial, bPhoneActive, True)
            Else 'Exact phone number supplied
                'Added to support number lookup
                LineSrt = FindAddressMatch(Mid(m_cooked_phrase, 6))
                If LineSrt = "" Then
                    LineSrt = FormatPhoneNumber(CleanNum(Mid(m_cooked_phrase, 6), False, False))
                End If
                If gLogOutgoingCalls = 1 Then


                    WriteMon("Phone Line " & gLineNumber.ToString, "Outgoing Call: " & LineSrt, "", 0, "", 0, True)
                End If
                ' The raw spoken text is dialed. LineSrt is only used for the log line.
                DialNumber(Mid(m_cooked_phrase, 6), bPhoneActive, False)
            End If


            ' The status is set to connected only when the chosen branch dialed without an error.
            If Err.Number <> 0 Then
                WriteMon("Error", "Outgoing call dial failed: " & Err.Description, "", 0, "", 0, True)
                m_HangUpRequested = True
                OnHSEventsChange()
                HandleLineBusy()
                Exit Sub
            End If
            gLineStatus = line_status_values.LINE_CONNECTED

            ' NumToDial is only set by the address-book branches. A spoken number leaves it empty,
            ' so this wait is just the fixed 6 seconds.
            If gModemType = hspenum_modemtypes.HIPHONE Then 'when we dial a long distance number we have to wait way longer

                'Count the number of Commas in the string , = two second delty
                Dim LoopCount As Integer
                Dim WaitCount As Integer
                WaitCount = 0
                For LoopCount = 1 To Len(NumToDial)
                    If Mid(NumToDial, LoopCount, 1) = "," Then WaitCount = WaitCount + 1
                Next
                'we need to wait two seconds per comma and .15 sec for each number
                LoopCount = WaitCount * 2
                'then we adjust by subtracting the number of commas & then adding the wait for each number
                WaitCount = Len(NumToDial) - WaitCount
                ' LoopCount is an Integer, so the fractional digit time is rounded here. For
                ' "9,5551234" (1 comma, 8 other characters): 2 + 1.2 rounds to 3, plus 6 gives a
                ' 9000 ms wait.
                LoopCount = LoopCount + ((WaitCount) * 0.15)
                LoopCount = LoopCount + 6
                WaitMS(LoopCount * 1000)
            End If

            If gExternalVRLoaded = True Then
                RunExternalVR("PHONE")
            End If

            gdriver.HandsetLine()
            'Before we exit running the dial trigger need to restart HSPhone stuff

            OnHSEventsChange()
            ' The trigger selection is cleared at the end of outgoing call handling, as
            ' HandleLineBusy also does.
            mLine.PhoneTriggerSelected = False

        End If

    End Sub
    Friend Sub HandleLineBusy()
        mLine.PhoneTriggerSelected = False

    End Sub
    'Return the contents of the gVRPhrase variable
    Public Function GetLastVoiceCommand() As String

        On Error Resume Next


        GetLastVoiceCommand = gVRPhrase

    End Function

    Public Sub SetLastVoiceCommand(ByVal cmd As String)

        On Error Resume Next

        gVRPhrase = cmd
    End Sub

    Public Sub RingOn()

        On Error Resume Next


        gdriver.RingOn()

    End Sub

    Public Sub RingOff()


        On Error Resume Next

        gdriver.RingOff()

    End Sub


    Public Sub StartRing(ByVal ontime As Integer, ByVal offtime As Integer)


        On Error Resume Next

        gdriver.StartRinger(ontime, offtime)

    End Sub

    Public Sub AddCommand(ByVal cmd As String, ByVal index As Integer)

        '* When this function is called, HS has compiled the specified
        '* command.  cmd is the actual command.  Index is the index, unique to
        '* the calling plugin, used to identify the caller when the
        '* HSEvent() call back function is called.

        '* If a plug-in has its own VR engine, it should add the command to
        '* its internal grammar here.  Whenever the grammar is modified,
        '* IssueVR must be called to listen again.

        '* Plug-ins that use the Microsoft ASR engine can simply add the
        '* command to the grammar and listen for the event, using the following
        '* format for the commands:
        '*   <NUMBER>includes all of the command text in square brackets<NUMBER>

        Dim IsListening As Boolean
        Dim vrwords As cCmd2VrStr.VrStrWordsList


        On Error Resume Next

        ' Capture the listening state before StopListening so it can be restored at the end.
        IsListening = m_Listening


        'If cmd contains nothing then we are done...
        If cmd = "" Then Exit Sub


        If gDetailedLogging = True Then WriteMon("HSPhone", "Adding voice command: " & cmd, "", 0, "", 0, True)

        'Re-initialize grammar phrase array if this is the first time around
        If index = 401000 Then
            If mScriptStarted = False Then
                ResetGrammarVariables()
                mScriptStarted = True

                mCurrentGrammarIndex = 0
            End If
            StopListening()

        End If
        If index = 401000 Then
            If gDetailedLogging = True Then WriteMon("HSPhone", "Adding custom voice command: " & cmd, "", 0, "", 0, True)
            ' Each custom command gets its own id, counting up from 401000. For example, the third
            ' command of a script gets 401002.
            vrwords = cCmd2VrStr.Cmd2VrStrList(cmd, True, "", True, mCurrentGrammarIndex + index)
            mGrammar &= vbCrLf & vrwords.lChoicesStr
            mGrammar &= vbCrLf & vrwords.lAudioFilesStr
            ' Custom commands rewrite the grammar file at once, but with StartListen False the
            ' engine is not reloaded. Other commands are only appended to mGrammar.
            LoadGrammer(mGrammar & mGrammarPhrases, False)
            mCurrentGrammarIndex += 1
        Else

            vrwords = cCmd2VrStr.Cmd2VrStrList(cmd, True, "", True, index)
            mGrammar &= vbCrLf & vrwords.lChoicesStr
            mGrammar &= vbCrLf & vrwords.lAudioFilesStr


            '* Calling listen again resets the grammar based on the added words.
            'Return from not listening during add (if necessary...)
        End If
        If IsListening Then StartListening(False)

    End Sub
    Public Function RunScriptStatement(ByVal statement As String) As Object

        Dim code As String = ""
        Dim sError As String = ""
        Dim TempScript As MSScriptControl.ScriptControl = Nothing

        RunScriptStatement = Nothing
        Try
            ' create the scripting engine
            TempScript = GetScriptingEngine("HSPhone script")

            ' setup the scripting control object
            TempScript.Language = "vbscript"
            TempScript.AddObject("hsp", gPhoneLib.ghsp, False)
            TempScript.AddObject("hs", hsiface, False)
            ' This is in milliseconds: a script running longer than 30 seconds is stopped.
            TempScript.Timeout = 30000
            ' With no UI allowed, a script cannot open a dialog that would block the server
            ' thread.
            TempScript.AllowUI = False
            ' The statement is wrapped as the return value of a function so that Run can hand its
            ' value back. It must therefore be a single VBScript expression.
            code = "function mainfunc()" & vbCrLf

            ' the statement is simply a function call.  Pass the return
            code = code & "mainfunc = " & statement & vbCrLf

            ' back to the caller
            code = code & "end function"

            ' add the code into the script control.  if any syntax errors, they will
            ' show up here
            TempScript.AddCode(code)

            ' call the function and return the value it passes back
            Dim tempr As Object

            tempr = TempScript.Run("mainfunc") ' returns an object
            Dim err_no As Integer
            err_no = Err.Number
            RunScriptStatement = tempr

        Catch ex As Exception
            sError = "VBScript error: " & TempScript.Error.Description & " " & TempScript.Error.Text & " " & Err.Description & " On line: " & ccID.ToString
            WriteMon("Error", sError, "", 0, "", 0, True)

        End Try


    End Function


    Public Sub EndGrammer()


        On Error Resume Next
        ' The phrases are moved into mGrammar and cleared so that a second call does not append
        ' them twice.
        mGrammar = mGrammar & mGrammarPhrases
        mGrammarPhrases = ""

    End Sub
    Public Sub ClearScriptCommands()

        On Error Resume Next

        mScriptStarted = False


        If gDetailedLogging = True Then WriteMon("HSPhone", "Restoring voice commands", "", 0, "", 0, True)

        gHSEventsUpdated = False

        gInternalVRLoaded = False
        gExternalVRLoaded = False
        mLine.PhoneTriggerSelected = False

    End Sub
    Public Sub ResetGrammarVariables()
        On Error Resume Next
        mGrammar = ""
        MGrammarOptional = ""
        mGrammarPhrases = ""
        ' Setting Length to 0 empties the existing builder in place.
        mGrammarHS.Length = 0


    End Sub

    Sub SaveGrammarFile(ByVal fname As String, ByVal data As String)
        Dim filePath As String = ""

        Try
            ' A failure to create the directory is ignored here. FileOpen then fails and is logged
            ' below.
            If Not Directory.Exists(gWWWRoot & "\Grammar") Then
                System.IO.Directory.CreateDirectory(gWWWRoot & "\Grammar")
            End If
        Catch ex As Exception

        End Try
        Dim fileNum As Integer
        Try
            filePath = gWWWRoot & "\Grammar\" & fname
            fileNum = FreeFile()

            'Write out the contents of sData (the grammar data) and create the file if necessary
            FileOpen(fileNum, filePath, OpenMode.Output)
            'After file is created we need to add a grammar language ID to the xml for the grammar file
            'Grammars must specify a language for the phonetic stuff to work correctly
            Print(fileNum, "<GRAMMAR LANGID=""" & Hex(Val(gdriver.VRLanguageID)) & """>")
            Print(fileNum, data)
            Print(fileNum, "</GRAMMAR>")
            FileClose(fileNum)

        Catch ex As Exception

            WriteMon("Error", "Error creating grammar file: " & Err.Description, "", 0, "", 0, True)
            FileClose(fileNum)
        End Try


    End Sub
    Public Sub LoadGrammer(ByVal grm As String, ByVal StartListen As Boolean)

        Dim FName As String = ""


        'Make sure the current VR engine has been deactivated....

        Try

            ' An empty grammar returns before StopListening, so the current file and listening
            ' state stay as they are.
            If grm = "" Then Exit Sub

            StopListening()

            FName = "Grammar_Phone_" & gLineNumber.ToString & ".xml"


            Try

                If My.Computer.FileSystem.FileExists(gWWWRoot & "\Grammar\" & FName) Then
                    File.Delete(gWWWRoot & "\Grammar\" & FName)
                End If
            Catch ex As Exception

            End Try


            SaveGrammarFile(FName, grm)
            ' This is cleared just before the check below, so StartListen True always reloads the
            ' file into the engine.
            CurrentGrammarLoaded = False

            ' With StartListen False, listening has already been stopped and stays stopped unless
            ' the caller restarts it.
            If StartListen = True Then

                If CurrentGrammarLoaded = False Then
                    gdriver.LoadGrammarFromFile(gWWWRoot & "\Grammar\" & FName)
                    CurrentGrammarLoaded = True
                    VRMode = VR_Mode_for_Dequeue.Command

                    gdriver.EnableRecognitionRule(99999)
                End If
                If gDetailedLogging = True Then WriteMon("HSPhone", "Starting to listen due to grammar load", "", 0, "", 0, True)
                StartListening(False)
            End If

        Catch ex As Exception

            WriteMon("Error", "Program Error in LoadGrammer: " & ex.Message, "", 0, "", 0, True)

        End Try

    End Sub

    Sub BuildHSCommands()

        'give all the possible menu branchs their freinldy names and indexes
        If gDetailedLogging = True Then WriteMon("HSPhone", "Building HomeSeer voice commands: " & DateAndTime.Timer.ToString, "", 0, "", 0, True)

        Try
            ' The build appends to mGrammar without clearing it. Callers reset the grammar first
            ' or the commands are duplicated.
            mGrammar &= gLegacyVR.BuildCommandMenu(False, True)
        Catch ex As Exception
            WriteMon("Error", "Building phone voice recognition commands: " & ex.Message, "", 0, "", 0, True)
        End Try

        If gDetailedLogging = True Then WriteMon("HSPhone", "Finished build HomeSeer voice commands: " & DateAndTime.Timer.ToString, "", 0, "", 0, True)
    End Sub

End Class
