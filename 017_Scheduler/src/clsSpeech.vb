' Routes speech, voice-recognition and wave playback requests to the remote speaker hosts held in
' clsREMSpeech.RemoteHostsList, mostly by passing the host string to the REMSpeech backend.
' speakdev is the main entry point: it may rewrite recognised-command replies through
' GenerateOutgoingText and EditOutgoingText, then sends the text to speak-proxy plug-ins, to
' PlayWavFile when the text names an existing file, or to the backend as speech. ResponseObject
' and gMuteSpeech are instance state that the speak paths read. InitSpeechSystem must run before
' speaking so that the remoting service listens for hosts; ShutdownSpeechRemoting disconnects them
' again.
Imports HomeSeerAPI
Class clsSpeech
    ''' <summary>
    ''' Backend that the forwarding methods, the speak paths and PlayWavFile call; it must be
    ''' assigned before any of them run.
    ''' </summary>
    Public REMSpeech As clsREMSpeech
    Public gSpeechOK As Boolean
    Public gLastError As String
    ''' <summary>
    ''' When True, speakdev returns nospeechserver and speakdevnoproxy returns quietly, after
    ''' logging and before text reaches the backend; file playback is checked earlier, so it still
    ''' happens.
    ''' </summary>
    Public gMuteSpeech As Boolean
    Public Shared colLastVR As New SortedList
    ''' <summary>
    ''' Result of the last recognised command. speakdev passes it to GenerateOutgoingText for the
    ''' "json:" host and for IsVR calls, and this class only reads it.
    ''' </summary>
    Public ResponseObject As SpeechResponse = Nothing

    ''' <summary>
    ''' Tells each valid host that has a recognizer to reload its voice commands, skipping hosts
    ''' whose recognizer has custom commands active. Each host has its own Try, so a null entry or a
    ''' failing host does not stop the rest of the loop.
    ''' </summary>
    Public Sub VRChanged()
        Dim i As Integer
        Dim hst As HomeSeerAPI.RemoteHost

        For i = 0 To UBound(clsREMSpeech.RemoteHostsList)
            Try
                hst = clsREMSpeech.RemoteHostsList(i)
                If Not hst Is Nothing Then
                    If hst.valid = True Then
                        If hst.vr Is Nothing = False Then
                            If Not hst.vr.gCustomCommandsActive Then
                                Try
                                    REMSpeech.VRChanged(hst)
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try

        Next
    End Sub
    Public Sub CreateVoiceCommands()
        Dim i As Integer
        Dim hst As HomeSeerAPI.RemoteHost

        For i = 0 To UBound(clsREMSpeech.RemoteHostsList)
            Try
                hst = clsREMSpeech.RemoteHostsList(i)
                If Not hst Is Nothing Then
                    If hst.valid = True Then
                        If Not hst.vr Is Nothing Then
                            ' Clears the stored previous grammar before the menu is rebuilt. This
                            ' runs for every valid host with a recognizer, including hosts in
                            ' custom-command mode, which VRChanged skips.
                            hst.vr.mPreviousGrammar = ""
                            ' Create the custom grammar.
                            hst.vr.BuildCommandMenu(True, False)
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Splits "host:instance" at the first colon, with "*" as the wildcard for a missing part.
    ''' Examples: "den:2" gives "den" and "2"; "den" gives "den" and "*"; ":2" gives "*" and "2";
    ''' "a:b:c" gives "a" and "b:c".
    ''' </summary>
    Public Sub SplitHost(ByVal host As String, ByRef host_part As String, ByRef instance_part As String)
        If InStr(host, ":") > 0 Then
            host_part = Left(host, InStr(host, ":") - 1).Trim()
            instance_part = Mid(host, InStr(host, ":") + 1).Trim()
        Else
            host_part = host.Trim()
            instance_part = "*"
        End If
        If host_part.Trim().Length = 0 Then host_part = "*"
    End Sub

    ''' <summary>
    ''' This method and the getters and setters that follow pass the host string on unchanged; any
    ''' parsing or matching of it happens in the backend.
    ''' </summary>
    Public Sub StopSpeaking(ByVal host As String)

        REMSpeech.StopSpeaking(host)

    End Sub

    Public Function GetVolume(ByVal host As String) As Integer

        Return REMSpeech.GetVolume(host)

    End Function

    Public Function GetMuteStatus(ByVal host As String) As Boolean

        Return REMSpeech.GetMuteStatus(host)

    End Function
    Public Function GetListenStatus(ByVal host As String) As Boolean

        Return REMSpeech.GetListenStatus(host)

    End Function

    Public Function GetPauseStatus(ByVal host As String) As Short

        Return REMSpeech.GetPauseStatus(host)

    End Function

    Public Function GetVoiceName(ByVal host As String) As String

        Return REMSpeech.GetVoiceName(host)

    End Function

    ''' <summary>
    ''' Builds a comma-separated "HOSTNAME:INSTANCE" list of valid hosts, such as "A:1,B:1". A null
    ''' slot throws when valid is read, and the empty Catch skips that slot.
    ''' </summary>
    Public Function GetInstanceList() As String
        Dim r As HomeSeerAPI.RemoteHost
        Dim s As String = ""
        Dim i As Integer

        For i = 0 To UBound(clsREMSpeech.RemoteHostsList)

            Try
                r = clsREMSpeech.RemoteHostsList(i)

                If r.valid = True Then
                    If s = "" Then
                        s = r.hostname & ":" & r.instance
                    Else
                        s = s & "," & r.hostname & ":" & r.instance

                    End If
                End If

            Catch ex As Exception

            End Try

        Next

        Return s

    End Function

    Public Sub SetVolume(ByVal vol As Integer, ByVal host As String)

        REMSpeech.SetVolume(vol, host)

    End Sub

    Public Function IsBusy(ByVal host As String) As Boolean

        Return REMSpeech.IsSpeaking(host)

    End Function

    ''' <summary>
    ''' An empty host is passed straight on, and the backend decides what it targets.
    ''' </summary>
    Public Sub StartListening(Optional ByVal Host As String = "")
        REMSpeech.StartListening(Host)
    End Sub

    Public Sub StopListening(Optional ByVal Host As String = "")
        REMSpeech.StopListening(Host)
    End Sub

    ''' <summary>
    ''' vname is ByRef, so any change the backend makes to it reaches the caller.
    ''' </summary>
    Public Function SetVoice(ByRef vname As String, Optional ByVal host As String = "") As Short

        Return REMSpeech.SetVoice(vname, host)

    End Function

    Public Function SetListenMode(ByVal mode As Integer, ByVal host As String) As Integer

        Return REMSpeech.SetListenMode(mode, host)

    End Function

    Public Function GetListenMode(ByVal host As String) As Integer

        Return REMSpeech.GetListenMode(host)

    End Function

    ''' <summary>
    ''' Renders txt to fname on every host that matches the host pattern, using the same splitting
    ''' rules as SplitHost. The requested parts are upper-cased before they are compared, so they
    ''' match only when the stored hostname and instance are upper case.
    ''' </summary>
    Public Sub SpeakToFile(ByVal txt As String, ByVal fname As String, Optional ByVal voice As String = "", Optional ByVal host As String = "")
        Dim i As Integer
        Dim hst As HomeSeerAPI.RemoteHost
        Dim hostpart As String = ""
        Dim instancepart As String = ""
        Dim dosend As Boolean
        Dim hostsaydone As New Collection
        If InStr(host, ":") > 0 Then
            hostpart = Left(host, InStr(host, ":") - 1).Trim()
            instancepart = Mid(host, InStr(host, ":") + 1).Trim()
        Else
            hostpart = host.Trim()
            instancepart = "*"
        End If
        If hostpart.Trim().Length = 0 Then hostpart = "*"

        For i = 0 To UBound(clsREMSpeech.RemoteHostsList)

            Try
                hst = clsREMSpeech.RemoteHostsList(i)

                If hst.valid = True Then
                    dosend = False
                    ' The four tests cover the wildcard combinations; any one of them that holds
                    ' selects the host.
                    If hostpart = "*" And instancepart = "*" Then dosend = True
                    If hostpart = "*" And hst.instance = instancepart.ToUpper() Then dosend = True
                    If hst.hostname = hostpart.ToUpper() And instancepart = "*" Then dosend = True
                    If hst.hostname = hostpart.ToUpper() And hst.instance = instancepart.ToUpper() Then dosend = True
                    ' With a wildcard instance, only the first matching instance of each hostname
                    ' writes the file. Collection lookup by a missing key throws, so a hostname
                    ' not yet in hostsaydone leaves dosend unchanged. Example: the pattern "" with
                    ' hosts A:1, A:2 and B:1 writes on A:1 and B:1 only.
                    If instancepart = "*" Then
                        Try
                            Dim saidhost As String = hostsaydone(hst.hostname)
                            dosend = False
                        Catch
                        End Try
                    End If
                    If dosend Then
                        WriteMon("TTS", "SpeakToFile Host:Instance is " & hst.hostname & ":" & hst.instance)
                        Try
                            hst.client.SpeakToFile(txt, fname, voice)
                            ' The host is recorded only after a successful write, so if A:1 fails,
                            ' A:2 can still write for A.
                            hostsaydone.Add(hst.hostname, hst.hostname)
                        Catch ex As Exception
                            WriteMon("Error", "In SpeakToFile (" & hst.hostname & ":" & hst.instance & "): " & ex.Message)
                        End Try
                    End If
                End If

            Catch ex As Exception

            End Try

        Next
    End Sub

    Public Sub PauseAudio(ByVal host As String)
        REMSpeech.PauseAudio(host)
    End Sub

    Public Sub UnPauseAudio(ByVal host As String)
        REMSpeech.UnPauseAudio(host)
    End Sub

    Public Sub MuteAudio(ByVal host As String)
        REMSpeech.MuteAudio(host)
    End Sub

    Public Sub UnMuteAudio(ByVal host As String)
        REMSpeech.UnMuteAudio(host)
    End Sub

    ''' <summary>
    ''' Sends a message-type request without waiting, and returns the backend's status as it is.
    ''' </summary>
    Public Function SendMessage(ByVal message As String, ByVal host As String, ByVal showballoon As Boolean) As HomeSeerAPI.speak_error_values
        Return REMSpeech.Speak(message, False, host, speak_type_values.type_message, showballoon)
    End Function

    Private Function EditOutgoingText(ByVal CurrentText As String) As String
        'This function replaces verb tense so it will sound better when spoken
        Dim sReturn = ""
        Dim sPhrase() As String
        Dim sVerbTense = "I have " 'Default to 'I have'
        Dim sLastWord As String

        If CurrentText = "" Then Return "I didn't understand that."

        ' Cancellations, questions and any text containing "ok" are returned untouched. This is
        ' why the "Ok" default in GenerateOutgoingText is spoken exactly as "Ok".
        If CurrentText.ToLower = "cancelled" _
            Or CurrentText.ToLower = "i don't understand" _
            Or CurrentText.ToLower = "i could not find the device." _
            Or Right(CurrentText.ToLower, 1) = "?" _
            Or CurrentText.ToLower.Contains("okay") _
            Or CurrentText.ToLower.Contains("ok") Then
            'If just 'cancelled' text, just return it.
            'If just "okay, I've got it" just return that
            'If I don't understand puts "?" at the end
            'Do not change phrase if a question
            'If alarm phrase has changed, do NOT change phrase (OK may not be at the start)
            Return CurrentText
        End If

        If Not CurrentText.Contains("I will") Then
            CurrentText = CurrentText.Replace("I have ", "")
            sPhrase = CurrentText.Split(" "c)
            '1st See if first word is a verb.  If so, adjust the verb or the verb tense
            Select Case sPhrase(0).ToLower
                Case "set", "cet", "shut"
                    'Leave the phrase as it is
                Case "in", "at", "on", "next"
                    sVerbTense = "I will "
                Case "dim"
                    sPhrase(0) = "dimmed"
                Case "cancel"  'Special case, to end confusion about which device is being cancelled.
                    sPhrase(0) = "cancelled"
                Case "bright", "brighten", "increase", "decrease", "raise", "lower", "change", "turn", "lock", "unlock", "open", "close" 'some additional words we may want to change tense on
                    ' Adds past tense: "close" becomes "closed" and "lock" becomes "locked".
                    If Right(sPhrase(0), 1) = "e" Then
                        sPhrase(0) &= "d"
                    Else
                        sPhrase(0) &= "ed"
                    End If
                ' Any other first word is treated as the start of a device name. The last word
                ' becomes "is now <state>", and the whole phrase is prefixed with "The ". A
                ' one-word phrase gets no prefix.
                Case Else
                    'Change tense of verb in 2nd word (change above is first word)
                    '2nd Work should be the device name.  See if it is formatted as DEVICE_NAME IS/ARE STATUS
                    If sPhrase.Count > 1 Then
                        sVerbTense = "The "
                        Select Case sPhrase.Last  'Try to convert sentences from "Front porch is off" to "Front porch outlet is now on"
                            Case "percent", "degrees"
                                ' Keeps a value with its unit. In "Den lamp 50 percent", the last
                                ' word becomes "is now at 50 percent" and the "50" slot is
                                ' emptied; the double space this leaves is removed below, giving
                                ' "The Den lamp is now at 50 percent".
                                sLastWord = "at " & sPhrase(sPhrase.GetUpperBound(0) - 1) & " " & sPhrase(sPhrase.GetUpperBound(0))
                                sPhrase(sPhrase.GetUpperBound(0) - 1) = ""
                            Case Else
                                sLastWord = sPhrase.Last
                        End Select
                        sPhrase(sPhrase.GetUpperBound(0)) = "is now " & sLastWord
                    Else
                        sVerbTense = ""
                    End If

                    CurrentText = String.Join(" ", sPhrase)
                    CurrentText = CurrentText.Replace("   ", " ")
                    CurrentText = CurrentText.Replace("  ", " ")
                    ' The phrase is split again after the blank words are collapsed, so the plural
                    ' check below compares words that really are next to each other.
                    sPhrase = CurrentText.Split(" "c)

                    '2nd.5 Check words for singular / active device group and change to plural tense
                    Try
                        For i As Integer = 0 To sPhrase.GetUpperBound(0)
                            Dim sWord = sPhrase(i)
                            ' "is" becomes "are" when the word before it ends in "s", as in
                            ' "lights is" becoming "lights are". If "is" is the first word,
                            ' reading index -1 throws; the empty Catch then ends the loop, and the
                            ' phrase keeps the changes made so far.
                            If sWord = "is" AndAlso Right(sPhrase(i - 1), 1) = "s" Then
                                sPhrase(i) = "are"
                            End If
                        Next
                    Catch
                    End Try
            End Select

        Else
            Return CurrentText 'If "I will" is in phrase, strings were already changed, so we will send full phrase as is
        End If

        ' Only the Case Else branch joins the phrase again. The other cases rely on the array
        ' changed in place, and the prefix is added here.
        sReturn = sVerbTense & String.Join(" ", sPhrase)
        ' Covers a result that joins to nothing once the prefix is empty.
        If sReturn = "" Then sReturn = "I didn't understand that."
        Return sReturn

    End Function

    ''' <summary>
    ''' Chooses the reply text. When a response object is given, its ResponseType decides: device
    ''' and event successes go through EditOutgoingText, phrase triggers pass through as they are,
    ''' custom and error types use CustomResponse, and the other types map to fixed sentences.
    ''' Without a response object, the text is edited directly.
    ''' </summary>
    Private Function GenerateOutgoingText(ByVal CurrentText As String, Optional ByRef sro As SpeechResponse = Nothing) As String
        Dim sReturn As String = ""


        'First check to see if we have a SpeechResponseObject
        If sro IsNot Nothing Then
            Select Case sro.ResponseType

                Case eResponseType.DEVICE_TRIGGER_SUCCESS, eResponseType.EVENT_TRIGGER_SUCCESS
                    ' CurrentText is what gets edited here; the response object's fields are not
                    ' used for these types.
                    sReturn = EditOutgoingText(CurrentText)

                Case eResponseType.PHRASE_TRIGGER_SUCCESS
                    sReturn = CurrentText 'Do not change message if it comes from an event

                Case eResponseType.EVENTS_NOT_FOUND
                    sReturn = "No events were found."

                Case eResponseType.DEVICES_NOT_FOUND
                    sReturn = "No voice activated devices were found."

                Case eResponseType.COMMAND_NOT_FOUND
                    sReturn = "That command was not found on the device."

                Case eResponseType.NO_COMMAND_IN_PHRASE
                    sReturn = "No command was found in the phrase."

                Case eResponseType.EVENT_NOT_FOUND
                    sReturn = "That event was not found."

                Case eResponseType.DEVICE_NOT_FOUND
                    sReturn = "That device was not found."

                Case eResponseType.MULTIPLE_DEVICE_NAMES
                    sReturn = "More than one device was found with that name combination."

                Case eResponseType.MULTIPLE_EVENT_NAMES
                    sReturn = "More than one event was found with that name."

                Case eResponseType.NO_USER_FOR_REMINDER
                    sReturn = "The person the reminder was for was not found in the reminder list."
                Case eResponseType.EVENT_CANCELLED_SUCCESS
                    ' Uses the response's DeviceName; an empty name leaves a doubled space, which
                    ' is shrunk below.
                    sReturn = "The event for the " & sro.DeviceName & " has been cancelled."
                Case eResponseType.CANCELLED_EVENT_NOT_FOUND
                    sReturn = "The event to be cancelled was not found."
                Case eResponseType.CANCELLED_DEVICE_NOT_FOUND
                    sReturn = "The device for that event cancellation was not found."
                Case eResponseType.NO_LOCATION_FOUND
                    sReturn = "No location was found in the command."

                Case eResponseType.CUSTOM
                    'Set return text if it is a CUSTOM response type
                    sReturn = sro.CustomResponse

                Case eResponseType.ERROR
                    'Set return text if there is an error
                    sReturn = "The Echo encountered an error " & sro.CustomResponse

                Case Else
                    'Unknown response type
                    sReturn = "I didn't understand the request."

            End Select
        Else
            'Next see if we have text already
            If CurrentText = "" Then
                'If there is no text, send a default
                CurrentText = "Ok"

            End If
            'If we are here, we must have text in the currentText variable
            sReturn = EditOutgoingText(CurrentText)
        End If

        ' Shrinks runs of spaces left by blank or empty inserts and trims the ends; runs longer
        ' than four spaces may still keep more than one space.
        sReturn = sReturn.Replace("   ", " ")
        sReturn = sReturn.Replace("  ", " ")
        sReturn = sReturn.Trim

        Return sReturn
    End Function
    ''' <summary>
    ''' Main speak path. It returns goodspeak when the text is diverted to the web page, to proxies
    ''' or to a file, or when the device number is above 100. It returns the backend's status for
    ''' real speech, and the default value when catching up or when an exception is caught.
    ''' </summary>
    Public Function speakdev(ByRef device As Short, ByRef txt1 As String, ByRef w As Boolean, ByVal host As String, Optional ByVal LogTTS As Boolean = True, Optional ByVal IsVR As Boolean = False) As HomeSeerAPI.speak_error_values
        Dim txt As String = ""
        'Modify outgoing voice commands if they are the result of a voice command detected by this server
        If host = "json:" Then
            ' The "json:" host speaks nothing: the reply is stored for the web page, logged, and
            ' reported as goodspeak.
            WebUIJSONPage.SpeakPhrase = GenerateOutgoingText(txt1, ResponseObject)
            If gLogSpeech = True And LogTTS Then
                WriteMon("TTS", "Speak (" & host & "):" & txt1)
            End If
            Return speak_error_values.goodspeak
        Else
            ' txt1 is ByRef, so when IsVR is set the caller's variable also receives the rewritten
            ' reply.
            If IsVR Then txt1 = GenerateOutgoingText(txt1, ResponseObject)

            If gCatchingUp Then Exit Function
            Try
                If device > 100 Then  ' for holding special voice commands
                    Return speak_error_values.goodspeak
                End If

                If host Is Nothing Then host = ""
                If txt1 Is Nothing Then txt1 = ""

                txt = txt1.Trim
                txt = ModifySpeak(txt)

                ' When speak proxies are on, every non-null plug-in in gSpeakProxyCol gets the
                ' text, and no local speech or file playback happens. If the holder's SpeakIn
                ' throws, the same call is tried through the plug-in's remote interface. One
                ' failing plug-in does not stop the others.
                If gSpeakProxy Then
                    Try
                        Dim Entry As DictionaryEntry
                        Dim piTemp As AbstractPluginHolder
                        For Each Entry In gSpeakProxyCol
                            piTemp = Entry.Value
                            If Not piTemp Is Nothing Then
                                Try
                                    piTemp.SpeakIn(device, txt, w, host)
                                Catch exV1ex As Exception
                                    Try 'Must be a V2 plug-in!
                                        Dim PluginV2Proxy As IAllRemoteAPI = piTemp.GetInterface()
                                        Dim s As String = PluginV2Proxy.Name
                                        PluginV2Proxy.SpeakIn(device, txt, w, host)
                                    Catch exV2ex As Exception
                                        WriteMon("Error", "In SpeakDev calling a speak proxy plug-in, exception is " & exV2ex.Message)
                                    End Try
                                End Try
                            End If
                        Next
                    Catch ex As Exception
                        WriteMon("Error", "In SpeakDev SpeakProxy: " & ex.Message)
                    End Try
                    Return speak_error_values.goodspeak
                End If

                ' if its a simple wav or mp3 file just play it with the simple function
                ' if it is a file name we will use the wav player for simplicity
                If System.IO.File.Exists(FixPath(txt.Trim)) = True Then
                    PlayWavFile(txt, host, -1, -1, w)
                    Return speak_error_values.goodspeak
                End If

                If gLogSpeech = True And LogTTS Then
                    WriteMon("TTS", "Speak (" & host & "):" & txt)
                End If
                If gMuteSpeech Then Return speak_error_values.nospeechserver

                ' The return value is set here so that the wait loop below can run before the
                ' function ends.
                speakdev = REMSpeech.Speak(txt, w, host, speak_type_values.type_speech, False)


                ' When waiting, the loop polls the backend every 10 ms and runs DoEvents so the UI
                ' keeps responding. It stops when speaking ends or when 60 seconds of wall-clock
                ' time have passed.
                If w = True Then
                    Dim StartTime As DateTime = Now
                    Dim EndTime As Date
                    Dim TimeSpent As TimeSpan
                    Dim REMS As Boolean

                    Do
                        Application.DoEvents()
                        Threading.Thread.Sleep(10)
                        REMS = REMSpeech.IsSpeaking(host)
                        EndTime = Now
                        TimeSpent = EndTime.Subtract(StartTime)
                    Loop While REMS = True And TimeSpent.TotalSeconds < 60
                End If

            Catch ex As Exception
                ' Warnings are not logged during startup.
                If gStartingUp = False Then WriteMon("Warning", "In SpeakDev: " & ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Same flow as speakdev, but it skips the "json:" host, the reply rewriting and the proxies,
    ''' so proxy plug-ins can call it without being called back.
    ''' </summary>
    Public Sub speakdevnoproxy(ByRef device As Short, ByRef txt1 As String, Optional ByRef w As Boolean = False, Optional ByVal host As String = "")

        Dim txt As String = ""
        Dim timesc As Integer

        If gCatchingUp Then Exit Sub
        Try
            If device > 100 Then Exit Sub
            txt = txt1.Trim

            txt = ModifySpeak(txt)

            ' if it is a file name we will use the wav player for simplicity
            If System.IO.File.Exists(FixPath(txt.Trim)) = True Then
                PlayWavFile(txt, host, -1, -1, w)
                Exit Sub
            End If

            If gLogSpeech = True Then
                WriteMon("TTS", "Speak: (" & host & "):" & txt)
            End If
            ' When muted, it returns quietly and gives no error status.
            If gMuteSpeech Then Exit Sub

            REMSpeech.Speak(txt, w, host, speak_type_values.type_speech, False)

            ' The counter adds only the 10 ms sleeps and not the time DoEvents takes, so the 60000
            ' cap can allow a longer real wait than speakdev's wall-clock limit.
            If w = True Then
                Do
                    '  give OS time to process events 
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(10)
                    timesc = timesc + 10
                Loop While REMSpeech.IsSpeaking(host) = True And timesc < 60000
            End If

        Catch ex As Exception
            WriteMon("Warning", "Error in SpeakDevNoProxy: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Plays a sound file on a host. vol_left of -1 leaves the volume as it is, and a wait is
    ''' limited to about 60 seconds of polling.
    ''' </summary>
    Public Sub PlayWavFile(ByVal fname As String, ByVal host As String, ByVal vol_left As Int32, ByVal vol_right As Int32, ByVal wait As Boolean)
        Dim timesc As Integer
        Dim filelen As Integer
        Dim fname2 As String = ""

        Try
            Console.WriteLine("PlayWavFile: " & fname)
            fname2 = GetWaveFilePath(fname)
            ' FileLen throws when the resolved path does not exist; the outer Catch logs that, and
            ' nothing is sent.
            filelen = Microsoft.VisualBasic.FileSystem.FileLen(fname2)
            ' A zero-length file is logged, but the request is still sent to the backend.
            If filelen = 0 Then
                WriteMon("Error", "File not found or file is 0 length: " & fname2)
            End If

            If vol_left <> -1 Then
                ' The volume is set through the gSpeech instance rather than this class's own
                ' SetVolume.
                gSpeech.SetVolume(vol_left, host)
            End If

            ' The length is passed along with the wave request.
            REMSpeech.Speak(fname2, wait, host, speak_type_values.type_wave, False, filelen)
            If wait Then 'limit wait to 60 secs
                Do
                    System.Threading.Thread.Sleep(10)
                    Application.DoEvents()
                    timesc += 10
                Loop While REMSpeech.IsSpeaking(host) = True And timesc < 60000
            End If
        Catch ex As Exception
            WriteMon("Error", "In PlayWavFile: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the last error and marks speech as available before the remoting listener starts; a
    ''' start failure is only logged and leaves gSpeechOK True.
    ''' </summary>
    Sub InitSpeechSystem()

        gLastError = ""
        gSpeechOK = True

        StartSpeechRemoting()

    End Sub

    ''' <summary>
    ''' First disconnects each valid host's client, then has the service drop every connection. Each
    ''' step has its own Try, so one failure does not stop the rest.
    ''' </summary>
    Public Sub ShutdownSpeechRemoting()
        Dim r As HomeSeerAPI.RemoteHost
        Dim i As Integer


        For i = 0 To UBound(clsREMSpeech.RemoteHostsList)

            Try
                r = clsREMSpeech.RemoteHostsList(i)

                If r.valid = True Then
                    r.client.Disconnect()
                End If
            Catch ex As Exception

            End Try
        Next


        Try

            clsREMSpeechService.DisconnectAll()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Starts the listener for remote speaker hosts. The port is logged only if Init does not
    ''' throw; otherwise the error is logged instead.
    ''' </summary>
    Public Sub StartSpeechRemoting()

        Try

            clsREMSpeechService.Init()

            WriteMon("Speech", "Listening for remote speaker connections on port " & gSpeechPort.ToString)

        Catch ex As Exception

            WriteMon("Error", "Starting Speech Remoting Interface: " & ex.Message)

        End Try

    End Sub

End Class
