' Matches spoken phrases to devices and to voice-triggered events, and passes recognized phrases
' on for processing. BuildDeviceList collects lowercase name and location combinations for each
' device, keyed by ref. ReplaceDeviceNames scans a phrase for the best-fitting combination. When
' the fit is ambiguous or a location follows it, ReplaceDeviceNames calls Qualify_The_Match to try
' longer location phrasings, then rewrites the phrase with a DVREF: token. The best hit travels in
' a DeviceMatch passed by reference, and the outcome is reported through the ByRef match flag and
' the SpeechResponse's ResponseType. Recognize either runs Recognize_Microphone at once or
' enqueues the request and signals MREV_Rec, which wakes RecognitionProc to dequeue and process
' it.
Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports Scheduler.Classes

Partial Public Class clsVR

    ' ********************************************************************************************
    ' ************************* ADVANTAGE VOICE - SPEECH RECOGNITION *****************************
    ' ********************************************************************************************

    'check for a device name match first
    Private Sub ReplaceDeviceNames(ByRef devices As SortedList, ByRef parsed_phrase As String, ByRef match As Boolean, ByRef sro As SpeechResponse)

        ' Finds the one device whose name forms best fit the phrase. On success it replaces that
        ' text in parsed_phrase with "DVREF:" plus the device ref and sets match to True. On
        ' failure parsed_phrase is left as is, and sro.ResponseType tells whether no device or
        ' several devices fit.
        Dim dt_count As Integer = 0
        Dim wrds() As String
        Dim start_point() As Integer 'index 0 = left pointer, index 1 = right pointer
        Dim match_this As Boolean
        Dim vdnames As DeviceNames
        Dim low_orig As String
        ' Carries the best hit across all devices and name forms: Name, Ref, WordCount,
        ' DeviceCount, ComboIndex, and a Command that only Qualify_The_Match fills in.
        Dim dvMatch As New DeviceMatch
        Dim object_name As String = ""
        Dim i As Integer
        Dim verb As String = ""
        Dim qualifier As Integer
        Dim loc_left As Integer
        Dim remaining_phrase As String
        Dim rem_phrase() As String
        Dim loc_found As Boolean = False

        ' Matching uses a lowercase copy, and BuildDeviceList stores the name forms in lowercase.
        ' parsed_phrase keeps its original case for the final Replace.
        low_orig = parsed_phrase.ToLower

        If devices.Count > 0 Then
            ' Default result. The scan may change it to MULTIPLE_DEVICE_NAMES, and it is
            ' overwritten with DEVICE_TRIGGER_SUCCESS if a match is accepted.
            sro.ResponseType = eResponseType.DEVICE_NOT_FOUND
            For Each de As DictionaryEntry In devices
                vdnames = CType(de.Value, DeviceNames)
                Dim stop_pnt As Integer
                Dim start_pnt As Integer
                ' A device with its own voice command is matched only on that command (k = 5).
                ' Otherwise the five name forms k = 0 to 4 are tried, from both locations plus
                ' name down to the bare name.
                If vdnames.voice_command <> "" Then
                    start_pnt = 5
                    stop_pnt = 5
                Else
                    start_pnt = 0
                    stop_pnt = 4
                End If
                For k = start_pnt To stop_pnt
                    Select Case k
                        Case 0
                            object_name = vdnames.full_name_l1_l2_lowercase
                        Case 1
                            ' Form 1 always puts location1 before location2, while form 0 follows
                            ' bLocationFirst, so the two forms differ when locations are stored
                            ' second-first.
                            object_name = vdnames.location1 & " " & vdnames.full_name_l2_lowercase
                        Case 2
                            object_name = vdnames.full_name_l1_lowercase
                        Case 3
                            object_name = vdnames.full_name_l2_lowercase
                        Case 4
                            object_name = vdnames.full_name_lowercase
                        Case 5
                            object_name = vdnames.voice_command
                    End Select

                    ' Hyphens and underscores become spaces, so a name stored as "floor-lamp" can
                    ' match the spoken "floor lamp".
                    object_name = Replace(object_name, "-", " ")
                    object_name = Replace(object_name, "_", " ")
                    object_name = object_name.Trim

                    'see if the device name is referred to in order, like "media room floor light"
                    'strip the leftmost word and search for the device name combo to find the best fit. Ex: match "your media floor light" if the name is "media room floor light"
                    'strip the right most word if no match. Ex: match "media floor light switch" if the name is "media floor light"
                    wrds = object_name.Split(" "c)
                    ' Each miss rebuilds the whole name with the space after word start_point(0)
                    ' removed, joining adjacent words in turn. For "media room floor light" the
                    ' tries are "media room floor light", "mediaroom floor light", "media
                    ' roomfloor light" and "media room floorlight". The search stops at the first
                    ' try found or once start_point(1) reaches the last word.
                    remaining_phrase = object_name
                    ' Resets both pointers to 0 for every name form.
                    ReDim start_point(1)
                    match_this = False
                    'start in the middle and work left to the first word then right to the last word
                    Do
                        ' Word count of the current try, used to rank hits: more words beat fewer.
                        dt_count = remaining_phrase.Split(" "c).Length()
                        ' This is a substring test, so a try can also sit inside a longer word of
                        ' the phrase.
                        If low_orig.Contains(remaining_phrase) Then  ' Got a hit!
                            'replace the longest match first
                            match_this = True
                            'see if this one is a longer match than others we got. 
                            If dt_count > dvMatch.WordCount Then
                                dvMatch.Name = remaining_phrase
                                dvMatch.Ref = vdnames.ref
                                dvMatch.WordCount = dt_count
                                dvMatch.DeviceCount = 1
                                dvMatch.ComboIndex = k 'used for same length matches, first match is better than the last
                            ElseIf dt_count = dvMatch.WordCount Then
                                If remaining_phrase.Length > dvMatch.Name.Length Then
                                    dvMatch.Name = remaining_phrase
                                    dvMatch.Ref = vdnames.ref
                                    dvMatch.DeviceCount = 1
                                    dvMatch.ComboIndex = k
                                Else
                                    'same length, pick first match
                                    If k < dvMatch.ComboIndex Then
                                        dvMatch.Name = remaining_phrase
                                        dvMatch.Ref = vdnames.ref
                                        dvMatch.DeviceCount = 1
                                        dvMatch.ComboIndex = k
                                    ElseIf k = dvMatch.ComboIndex Then
                                        ' Another device answers to the same words in the same
                                        ' form. DeviceName records the shared text in case the
                                        ' ambiguity is not resolved later.
                                        dvMatch.DeviceCount += 1
                                        sro.DeviceName = remaining_phrase
                                        sro.ResponseType = eResponseType.MULTIPLE_DEVICE_NAMES
                                    End If
                                End If
                            End If
                        Else  'strip the edge and try again
                            ' we have 1 word left, quit
                            If start_point(1) = wrds.GetUpperBound(0) Then
                                Exit Do
                            Else
                                If dt_count > 1 Then 'min 2 words
                                    If start_point(0) = start_point(1) Then 'move the right pointer first
                                        start_point(1) += 1
                                    Else  'if right pointer is ahead, increment the left pointer
                                        start_point(0) += 1
                                        start_point(1) += 1
                                    End If
                                    remaining_phrase = ""
                                    For i = 0 To wrds.GetUpperBound(0)
                                        remaining_phrase &= wrds(i)
                                        If i <> start_point(0) Then remaining_phrase &= " "
                                    Next
                                    remaining_phrase = Trim(remaining_phrase)
                                Else
                                    Exit Do
                                End If
                            End If
                        End If
                    Loop Until match_this = True
                Next
            Next
            ' An empty Name means no form of any device was found. match_this stays False and the
            ' response stays DEVICE_NOT_FOUND.
            If dvMatch.Name <> "" Then
                'see how many devices in the matched name. If more than one and preceded by a single word, strip the 2nd word and search for the new match of one device
                'find the position of the device name and the preceding word
                qualifier = InStr(low_orig, dvMatch.Name.ToLower) 'get the position of the device name
                If qualifier > 2 Then
                    ' The backward search starts at qualifier - 2 to skip the space directly
                    ' before the name. Example: in "turn on the kitchen light" the name starts at
                    ' 13, the search from 11 finds the space at 8, and Mid takes " the " (5
                    ' characters), trimmed to "the".
                    loc_left = InStrRev(low_orig, " ", qualifier - 2) 'get the position of the previous space or the start of the string
                    If loc_left = 0 Then loc_left = 1
                    verb = Mid(parsed_phrase, loc_left, qualifier - loc_left)
                    verb = Trim(verb)
                    verb = verb.ToLower
                Else
                    ' A name at or next to the start of the phrase has no preceding word and is
                    ' treated like "the".
                    verb = "the"
                End If

                Select Case verb
                    ' When an article, preposition or command word precedes the name, the code
                    ' goes on to check for a location after it. Any other word, possibly part of a
                    ' location, goes to Case Else.
                    Case "the", "my", "our", "his", "her", "their", "your", "its", "of", "for", "on", "off", "cancel", "turn", "shut", "lock", "unlock", "open", "close", "set", "cet", "dim", "bright", "brighten", "increase", "decrease", "raise", "lower", "change"

                        ' loc_found only says that " in the ", " in " or " on the " follows the
                        ' name. Qualify_The_Match checks which location it actually is.
                        ReDim rem_phrase(2)
                        rem_phrase(0) = dvMatch.Name & " in the "
                        rem_phrase(2) = dvMatch.Name & " on the "
                        rem_phrase(1) = dvMatch.Name & " in "
                        For i = 0 To 2
                            If low_orig.Contains(rem_phrase(i)) Then   'search for the verb
                                loc_found = True
                                Exit For
                            End If
                        Next
                        If loc_found = True Then
                            ' With a location phrase present, the match is kept only if
                            ' Qualify_The_Match finds a longer device-plus-location form.
                            ' Otherwise the result is DEVICE_NOT_FOUND, even for a single
                            ' candidate.
                            match_this = Qualify_The_Match(devices, low_orig, dvMatch)
                            If match_this = True Then
                                'want the original spelling here
                            Else
                                sro.ResponseType = eResponseType.DEVICE_NOT_FOUND
                            End If
                        Else 'need to check the match in case single word verbs were matched incorrectly
                            ' Without a location phrase, a unique hit is accepted as is. Several
                            ' equal hits go to Qualify_The_Match to look for a longer form that
                            ' tells them apart.
                            If dvMatch.DeviceCount > 1 Then
                                match_this = Qualify_The_Match(devices, low_orig, dvMatch)
                            Else
                                match_this = True
                            End If
                        End If
                        'move on to commands and events
                    Case Else 'no better match available
                        ' The return value is ignored here and DeviceCount decides.
                        ' Qualify_The_Match keeps the earlier count when no location form is
                        ' found.
                        Qualify_The_Match(devices, low_orig, dvMatch)
                        ' Example: with DeviceCount 2 and no longer form found, the count 2 is
                        ' restored and the result is MULTIPLE_DEVICE_NAMES.
                        If dvMatch.DeviceCount = 1 Then
                            'want to get the original spelling here
                            match_this = True
                        ElseIf dvMatch.DeviceCount > 1 Then
                            match_this = False
                            sro.ResponseType = eResponseType.MULTIPLE_DEVICE_NAMES
                        Else
                            sro.ResponseType = eResponseType.DEVICE_NOT_FOUND
                        End If
                End Select
            End If

            'now parse the command
            If match_this = True Then
                sro.ResponseType = eResponseType.DEVICE_TRIGGER_SUCCESS
                match = True
                ' Start 1 and count -1 replace every occurrence, and CompareMethod.Text lets the
                ' lowercase name find the phrase's original casing. Example: "Turn on the light in
                ' the kitchen" matched to "light in the kitchen" with ref 12 becomes "Turn on the
                ' DVREF:12".
                parsed_phrase = Replace(parsed_phrase, dvMatch.Name, "DVREF:" & dvMatch.Ref.ToString, 1, -1, CompareMethod.Text)
                ' An "on" or "off" between the name and its location was swallowed by the
                ' replacement, so it is appended again. Example: "turn the light off in the
                ' kitchen" gives "turn the DVREF:12 off".
                If dvMatch.Command <> "" Then
                    parsed_phrase = parsed_phrase & " " & dvMatch.Command
                End If
            End If
        Else
            ' An empty device list skips all matching.
            sro.ResponseType = eResponseType.DEVICE_NOT_FOUND
        End If
    End Sub

    'return true if a better match is found, else return false. Pass devmatch back regardless. don use global
    Private Function Qualify_The_Match(ByVal devices As SortedList, ByVal parsed_phrase As String, ByRef MatchedDevice As DeviceMatch) As Boolean

        ' Holds the 28 location phrasings built for each candidate device. Their indices decide
        ' which ones carry an on/off command.
        Dim dvnames(27) As String
        Dim cnt As Integer
        Dim vdnames As DeviceNames
        Dim Found As Boolean = False
        Dim lDevName As String = ""
        Dim device As String = ""
        Dim loc1 As String = ""
        Dim loc2 As String = ""
        Dim j As Integer = 0

        ' Spaces are removed from the matched name and from each device's bare name, so "floor
        ' lamp" and "floorlamp" compare equal. Only devices whose bare name equals the matched
        ' text are candidates.
        lDevName = MatchedDevice.Name.ToLower
        lDevName = lDevName.Replace(" ", "") 'remove all spaces from name, drop down to substring matching
        ' Reset so the count reflects only devices whose location forms appear in the phrase.
        ' The earlier count is kept when no longer form is found.
        Dim prior_count As Integer = MatchedDevice.DeviceCount
        MatchedDevice.DeviceCount = 0

        ' Runs up to four passes over all devices, j = 0 to 3, each with a different spacing of
        ' the location names.
        Do
            For Each de As DictionaryEntry In devices

                vdnames = CType(de.Value, DeviceNames)

                'strip spaces
                device = vdnames.full_name_lowercase
                device = device.Replace(" ", "")
                If lDevName = device Then
                    ' Passes 1 to 3 skip devices whose locations lack the needed spaces, since
                    ' they would only repeat pass 0.
                    Select Case j
                        Case 0 ' both locations, current order
                            loc1 = vdnames.location1
                            loc2 = vdnames.location2
                        Case 1 ' spaces removed from the first location
                            If vdnames.location1.Contains(" ") Then
                                loc1 = vdnames.location1.Replace(" ", "")
                                loc2 = vdnames.location2
                            Else
                                Continue For
                            End If
                        Case 2 ' spaces removed from the second location
                            If vdnames.location2.Contains(" ") Then
                                loc1 = vdnames.location1
                                loc2 = vdnames.location2.Replace(" ", "")
                            Else
                                Continue For
                            End If
                        Case 3 ' spaces removed from both locations
                            If vdnames.location1.Contains(" ") And vdnames.location2.Contains(" ") Then
                                loc1 = vdnames.location1.Replace(" ", "")
                                loc2 = vdnames.location2.Replace(" ", "")
                            Else
                                Continue For
                            End If
                    End Select

                    loc1 = loc1.Trim
                    loc2 = loc2.Trim
                    ' Forms 0 to 9, 26 and 27 name the device with its locations. Even forms 10 to
                    ' 24 insert "on" and odd forms 11 to 25 insert "off" between name and
                    ' location, as in "light off in the kitchen".
                    dvnames(0) = (loc1 & " " & loc2 & " " & vdnames.full_name_lowercase).ToLower
                    dvnames(1) = (loc2 & " " & loc1 & " " & vdnames.full_name_lowercase).ToLower
                    dvnames(2) = (vdnames.full_name_lowercase & " in the " & loc2 & " " & loc1).ToLower
                    dvnames(3) = (loc1 & " " & vdnames.full_name_lowercase).ToLower
                    dvnames(4) = (vdnames.full_name_lowercase & " in the " & loc1).ToLower
                    dvnames(5) = (vdnames.full_name_lowercase & " in " & loc1).ToLower
                    dvnames(6) = (vdnames.location2 & " " & vdnames.full_name_lowercase).ToLower
                    dvnames(7) = (vdnames.full_name_lowercase & " on the " & loc2).ToLower
                    dvnames(8) = (vdnames.full_name_lowercase & " in the " & loc1 & " on the " & loc2).ToLower
                    dvnames(9) = (vdnames.full_name_lowercase & " in " & loc1 & " on the " & loc2).ToLower
                    dvnames(10) = (vdnames.full_name_lowercase & " on in the " & loc2 & " " & loc1).ToLower
                    dvnames(11) = (vdnames.full_name_lowercase & " off in the " & loc2 & " " & loc1).ToLower
                    dvnames(12) = (vdnames.full_name_lowercase & " on in the " & loc1).ToLower
                    dvnames(13) = (vdnames.full_name_lowercase & " off in the " & loc1).ToLower
                    dvnames(14) = (vdnames.full_name_lowercase & " on in " & loc1).ToLower
                    dvnames(15) = (vdnames.full_name_lowercase & " off in " & loc1).ToLower
                    dvnames(16) = (vdnames.full_name_lowercase & " on on the " & loc2).ToLower
                    dvnames(17) = (vdnames.full_name_lowercase & " off on the " & loc2).ToLower
                    dvnames(18) = (vdnames.full_name_lowercase & " on in the " & loc1 & " on the " & loc2).ToLower
                    dvnames(19) = (vdnames.full_name_lowercase & " off in the " & loc1 & " on the " & loc2).ToLower
                    dvnames(20) = (vdnames.full_name_lowercase & " on in " & loc1 & " on the " & loc2).ToLower
                    dvnames(21) = (vdnames.full_name_lowercase & " off in " & loc1 & " on the " & loc2).ToLower
                    dvnames(22) = (vdnames.full_name_lowercase & " on on the " & loc1).ToLower
                    dvnames(23) = (vdnames.full_name_lowercase & " off on the " & loc1).ToLower
                    dvnames(24) = (loc1 & " " & vdnames.full_name_lowercase & " on on the " & loc2).ToLower
                    dvnames(25) = (loc1 & " " & vdnames.full_name_lowercase & " off on the " & loc2).ToLower
                    dvnames(26) = (loc1 & " " & vdnames.full_name_lowercase & " on the " & loc2).ToLower
                    dvnames(27) = (loc1 & " " & vdnames.full_name_lowercase & " in the " & loc2).ToLower

                    For cnt = 0 To dvnames.GetUpperBound(0)
                        ' A form that repeats the current Name is another device and raises the
                        ' count, so a second device with that form keeps the first ref. A strictly
                        ' longer form becomes the new Name with this device's ref and count 1.
                        ' Example: Name "light", phrase "turn on the light in the kitchen": the
                        ' kitchen device's form 4 wins.
                        If parsed_phrase.Contains(dvnames(cnt)) Then
                            If dvnames(cnt) = MatchedDevice.Name Then
                                MatchedDevice.DeviceCount += 1
                            Else
                                If dvnames(cnt).Length > MatchedDevice.Name.Length Then
                                    MatchedDevice.Name = dvnames(cnt)
                                    ' Command is assigned only for the on/off forms.
                                    Select Case cnt
                                        Case 10, 12, 14, 16, 18, 20, 22, 24
                                            MatchedDevice.Command = "on"
                                        Case 11, 13, 15, 17, 19, 21, 23, 25
                                            MatchedDevice.Command = "off"
                                    End Select
                                    MatchedDevice.Ref = vdnames.ref
                                    Found = True
                                    MatchedDevice.DeviceCount = 1
                                End If
                            End If
                        End If

                    Next
                End If
            Next
            ' A pass that adopts any longer form ends the loop and skips the remaining spacing
            ' variants.
            j += 1
        Loop Until (Found = True) Or (j > 3)

        ' With no longer form found, the caller's count is restored, so an ambiguity found by
        ' ReplaceDeviceNames survives the call.
        If Not Found Then MatchedDevice.DeviceCount = prior_count
        Return Found

    End Function

    ''' <summary>
    ''' Checks every event's voice-recognition triggers against the phrase. It returns 92005 at the
    ''' first trigger that VR_Utilities.MatchedVRPhrase accepts. With no hit it ends without a
    ''' Return and so yields 0.
    ''' </summary>
    Private Function CheckVRMatchForEvent(ByRef phrase As String) As Integer

        Dim e As EventClass
        Dim alertList As List(Of EventClass)

        alertList = EventManager.GetEvents("All Groups", "All Types")

        If alertList IsNot Nothing Then
            For Each e In alertList
                If e IsNot Nothing Then
                    Dim trigs = e.Triggers.GetAllOf(TRIGGER_TYPE.TYPE_VOICE_REC)
                    If trigs IsNot Nothing AndAlso trigs.Count > 0 Then
                        For Each trig As EvTrig_BASE In trigs
                            Dim rec_trig As EvTrig_VOICE_REC = DirectCast(trig, EvTrig_VOICE_REC)
                            If rec_trig.TriggerType = TRIGGER_TYPE.TYPE_VOICE_REC Then
                                If rec_trig.VoiceCommand IsNot Nothing Then
                                    ' The trigger's command is lowercased, while the phrase is
                                    ' passed as received, together with the event ref.
                                    If VR_Utilities.MatchedVRPhrase(rec_trig.VoiceCommand.ToLower, phrase, e.evRef) Then
                                        Return 92005
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Builds the SortedList that ReplaceDeviceNames searches. It holds one DeviceNames entry per
    ''' device the user may access that has auto voice command set, or every accessible device when
    ''' Get_All is True.
    ''' </summary>
    Private Function BuildDeviceList(ByVal quser As String, Optional ByVal Get_All As Boolean = False) As SortedList
        Dim devices As New SortedList
        Dim des As clsDeviceEnumeration
        Dim dvc As DeviceClass
        des = DV_Request(DeviceList_Request.Get_Enumerator, "")
        ' Without an enumerator the list is empty, which ReplaceDeviceNames reports as
        ' DEVICE_NOT_FOUND.
        If des Is Nothing Then Return devices
        While Not des.Finished
            dvc = des.GetNext
            If dvc Is Nothing Then Continue While
            ' Wrapping both the list and the token in commas makes InStr match whole entries only:
            ' ",Admin,Guest," contains ",Guest," but not ",Gue,". The entry "Any" admits every
            ' user.
            If InStr("," & dvc.HSUserAccess & ",", ",Any,") <> 0 OrElse InStr("," & dvc.HSUserAccess & ",", "," & quser & ",") <> 0 Then
                'the device has voice command enabled, or GetAll is set to True
                If dvc.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.AUTO_VOICE_COMMAND) Or Get_All Then
                    Dim vnames As New DeviceNames
                    ' bLocationFirst decides which location leads in both_locations and in name
                    ' form 0.
                    If bLocationFirst = True Then
                        vnames.both_locations = (dvc.HSLocation & " " & dvc.HSLocation2).ToLower
                        vnames.full_name_l1_l2_lowercase = (dvc.HSLocation & " " & dvc.HSLocation2 & " " & dvc.HSName).ToLower
                    Else
                        vnames.both_locations = (dvc.HSLocation2 & " " & dvc.HSLocation).ToLower
                        vnames.full_name_l1_l2_lowercase = (dvc.HSLocation2 & " " & dvc.HSLocation & " " & dvc.HSName).ToLower
                    End If
                    vnames.location1 = dvc.HSLocation.ToLower
                    vnames.location2 = dvc.HSLocation2.ToLower
                    vnames.full_name_l1_lowercase = (dvc.HSLocation & " " & dvc.HSName).ToLower
                    vnames.full_name_l2_lowercase = (dvc.HSLocation2 & " " & dvc.HSName).ToLower
                    vnames.full_name_lowercase = dvc.HSName.ToLower
                    vnames.voice_command = dvc.HSVoiceCommand.ToLower
                    vnames.ref = dvc.HSRef
                    ' Keys are "K" plus the ref, so entries are ordered by that text (K10 before
                    ' K9), and ties during matching are met in that order. A repeated ref would
                    ' make Add throw.
                    devices.Add("K" & dvc.HSRef.ToString, vnames)

                End If
            End If
        End While
        Return devices
    End Function

    ''' <summary>
    ''' Normalizes null arguments to empty strings, wraps the phrase in a RecognitionInfo and hands
    ''' it on. It always returns an empty string.
    ''' </summary>
    Public Function Recognize(ByRef raw_phrase As String, ByRef parsed_phrase As String, ByRef id As Integer, ByRef host As String) As String
        If raw_phrase Is Nothing Then raw_phrase = ""
        If parsed_phrase Is Nothing Then parsed_phrase = ""
        If host Is Nothing Then host = ""

        Dim Reco As New RecognitionInfo
        Console.WriteLine(parsed_phrase & " ID=" & id.ToString)
        fDEBUG_VR("Recognize(Enqueue): RAW=" & raw_phrase & ", Cooked=" & parsed_phrase & ", ID=" & id.ToString & ", Host=" & host)
        Reco.Raw_Phrase = raw_phrase
        Reco.Parsed_Phrase = parsed_phrase
        Reco.Phrase_ID = id
        Reco.Host = host
        'for the network microphone do not queue the command. This is a web page action and if can get jammed up
        If host = "json:" Then
            ' The "json:" host is processed synchronously on the caller's thread. Every other host
            ' is queued.
            Recognize_Microphone(Reco)
        Else
            ' The item is queued before Set, so the woken RecognitionProc finds it.
            RecognitionQueue.Enqueue(Reco)
            MREV_Rec.Set()
        End If
        Return ""
    End Function

    ' starts as a thread when the plugin inits
    Private Sub RecognitionProc()

        ' Each time MREV_Rec is signalled, one pass takes at most one RecognitionInfo off the
        ' queue and processes it on this thread, so queued phrases are handled one at a time in
        ' arrival order.
        Dim Reco As RecognitionInfo
        ' The loop has no exit, so the thread ends only through an exception.
        Try
            Do While True
                MREV_Rec.WaitOne()
                ' The count check guards the Dequeue for wake-ups with nothing queued.
                If RecognitionQueue.Count > 0 Then
                    Reco = Nothing
                    Reco = RecognitionQueue.Dequeue()
                    If Reco IsNot Nothing Then
                        Recognize_Microphone(Reco)
                    End If
                End If
            Loop
        Catch ex As System.Threading.ThreadAbortException When Not System.Threading.Thread.CurrentThread.Name.EndsWith("_Recognition LOCAL")
            ' An abort logs a stop notice, except on threads whose name ends in "_Recognition
            ' LOCAL". Their abort falls to the general handler and is logged as a warning.
            WriteMon("ASR", "Speaker Client speech recognition stopped", "", 0, "HomeSeer", 0, True)
        Catch ex As Exception
            WriteMon("Warning", "In Recognition thread: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

End Class
