Imports System.Reflection
Imports Microsoft.VisualBasic
Imports Scheduler.Classes
Imports System.Text.RegularExpressions
Imports HomeSeerAPI
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web
Imports System.Web.HttpUtility

Partial Public Class clsVR

    Private Function CancelEvents(ByRef parsed_phrase As String, ByRef sro As SpeechResponse, ByVal quser As String) As Integer

        Dim dev As DeviceNames
        Dim de As DictionaryEntry
        Dim sDevice As String = ""
        Dim vrd As New DeviceMatch
        Dim WordCount As Integer = 0
        Dim sWDs() As String
        Dim StrVariation As String
        Dim iWDsSearchIndex() As Integer
        Dim i, j, k, combo_start, combo_end As Integer
        Dim phrase_ext As String = ""
        Dim ref_location_exists As Boolean = False
        Dim dev_search_str() As String
        Dim return_value As Integer = 0
        Dim qualified As Boolean
        Dim device_match As Boolean = False

        ' Matching is done on this lowercased copy; parsed_phrase keeps its case and is only read
        ' here.
        Dim phrase_search = parsed_phrase.ToLower
        Dim dd As SortedList = Me.BuildDeviceList(quser, True)
        'See if Event match exists

        If dd.Count > 0 Then
            ' Stays as the response unless a later step replaces it, so a list with no matching
            ' name ends as DEVICE_NOT_FOUND.
            sro.ResponseType = eResponseType.DEVICE_NOT_FOUND
            'See if there is a device match and see if it is unique
            For Each de In dd
                dev = de.Value
                If dev.voice_command <> "" Then
                    ' A device with a voice command is tried only under that command (form 5);
                    ' otherwise the five name forms 0 to 4 are tried.
                    combo_start = 5
                    combo_end = 5
                Else
                    combo_start = 0
                    combo_end = 4
                End If
                For j = combo_start To combo_end
                    Select Case j
                        Case 0
                            sDevice = dev.full_name_l1_l2_lowercase
                        Case 1
                            sDevice = dev.location1 & " " & dev.full_name_l2_lowercase
                        Case 2
                            sDevice = dev.full_name_l1_lowercase
                        Case 3
                            sDevice = dev.full_name_l2_lowercase
                        Case 4
                            sDevice = dev.full_name_lowercase
                        Case 5
                            sDevice = dev.voice_command
                    End Select
                    sDevice = Replace(sDevice, "-", " ")
                    sDevice = sDevice.Trim
                    sWDs = sDevice.Split(" "c)
                    StrVariation = sDevice
                    ' Two zeroed indexes; each failed try moves them one word along to build the
                    ' next variation.
                    ReDim iWDsSearchIndex(1)
                    qualified = False
                    Do
                        'Set match name to shortest and most significant part of name so that we 
                        'do not pick up only first part of the name of the device that has a lot of words in it 
                        'Example1 of  "Computer   room Living   room"    will pick the    "Computer"
                        'Example2 of  "Living   room"    will pick the    "Living   room"    not  just the    "Living" 
                        WordCount = StrVariation.Split(" "c).Length 'Word count 

                        ' Contains is a substring test, so a name also matches inside a longer
                        ' word of the phrase.
                        If phrase_search.Contains(StrVariation) Then
                            qualified = True
                            device_match = True
                            'Check for count which also includes words
                            If WordCount <= vrd.WordCount Then
                                If WordCount = vrd.WordCount Then
                                    If StrVariation.Length <= vrd.Name.Length Then
                                        If j <= vrd.ComboIndex Then
                                            If j = vrd.ComboIndex Then
                                                vrd.DeviceCount += 1
                                                sro.DeviceName = StrVariation
                                                sro.ResponseType = eResponseType.MULTIPLE_CANCELLED_DEVICE_NAMES
                                                device_match = False
                                            End If
                                        Else
                                            device_match = False
                                        End If
                                    End If
                                End If
                            End If
                            'If device_match is still true then set all values to VRD
                            If device_match = True Then
                                vrd.Name = StrVariation
                                vrd.Ref = dev.ref
                                vrd.WordCount = WordCount
                                vrd.DeviceCount = 1
                                vrd.ComboIndex = j
                                ' Record only the location parts the matched form contained.
                                Select Case j
                                    Case 0, 1
                                        vrd.Location1 = dev.location1
                                        vrd.Location2 = dev.location2
                                    Case 2
                                        vrd.Location1 = dev.location1
                                        vrd.Location2 = ""
                                    Case 3
                                        vrd.Location1 = ""
                                        vrd.Location2 = dev.location2
                                    Case 4
                                        vrd.Location1 = ""
                                        vrd.Location2 = ""
                                End Select

                            End If

                        Else
                            ' Each retry removes the space after one word instead of dropping
                            ' words. "living room lamp" becomes "livingroom lamp", then "living
                            ' roomlamp", then the loop stops. A one-word name gets no retry.
                            If iWDsSearchIndex(1) <> sWDs.GetUpperBound(0) AndAlso WordCount > 1 Then
                                If iWDsSearchIndex(0) = iWDsSearchIndex(1) Then
                                    iWDsSearchIndex(1) += 1
                                Else
                                    iWDsSearchIndex(0) += 1
                                    iWDsSearchIndex(1) += 1
                                End If
                                StrVariation = ""
                                For i = 0 To sWDs.GetUpperBound(0)
                                    StrVariation = StrVariation & sWDs(i)
                                    If i <> iWDsSearchIndex(0) Then StrVariation = StrVariation & " "
                                Next i
                                StrVariation = Trim(StrVariation)
                            Else
                                Exit Do
                            End If
                        End If
                    Loop Until qualified


                Next j


            Next 'de

            'If more than one device match is found then see if one of them contains a location
            'So if there was a curtain in a kitchen called curtain and curtain in the living room
            'Then these would be "Kitchen Curtain" and "Curtain"
            'If user said "Curtain in Kitchen" then the vrd will not contain "Curtain"
            'but "Kitchen Curtain" only because they both matched


            'Check vrd and if count is > 0 then check for additional phrasing
            If vrd.Name <> "" Then 'Device name found
                'See if additional phrasing exists like
                'turn off AND LOCK the framisdoor
                'Look for lock/unlock/open/close/turn/on/off/dim/etc 

                j = InStr(phrase_search, vrd.Name.ToLower)
                ' j is 1-based. For "cancel the lamp" and "lamp", j = 12 and the search from 10
                ' finds the space at 7, so Mid(7, 5) gives " the ", trimmed to "the".
                If j > 2 Then
                    k = InStrRev(phrase_search, " ", j - 2)
                    ' The name follows the first word of the phrase, so that word starts at
                    ' position 1.
                    If k = 0 Then k = 1
                    phrase_ext = Mid(parsed_phrase, k, j - k)
                    phrase_ext = Trim(phrase_ext)
                    phrase_ext = phrase_ext.ToLower
                Else
                    ' The name is at the start of the phrase, or not found, so it is treated as if
                    ' preceded by an article.
                    phrase_ext = "the"
                End If
                Select Case phrase_ext
                    Case "the", "my", "our", "his", "her", "their", "your", "its", "of", "for", "cancel", "turn", "shut", "lock", _
                         "unlock", "open", "close", "set", "cet", "dim", "bright", "brighten", "increase", "decrease", "raise", "lower", "change"

                        ' " in " alone already covers " in the "; any of these after the name
                        ' means a location follows it.
                        dev_search_str = New String() {vrd.Name & " in the ", vrd.Name & " in ", vrd.Name & " on the "}
                        For i = 0 To 2
                            If phrase_search.Contains(dev_search_str(i)) Then
                                ref_location_exists = True
                                Exit For
                            End If
                        Next
                        If ref_location_exists = True Then
                            qualified = Qualify_The_Match(dd, phrase_search, vrd)
                            If qualified = False Then
                                sro.ResponseType = eResponseType.CANCELLED_DEVICE_NOT_FOUND
                            End If
                        ElseIf vrd.DeviceCount > 1 Then
                            qualified = Qualify_The_Match(dd, parsed_phrase, vrd)
                        Else
                            qualified = True
                            'Name already exists in the vrd
                        End If
                    Case Else
                        'Here we know that phrase_ext was not any of the actions but it was something else which is a part of the name
                        'So we will need to try to find the match anyway
                        Qualify_The_Match(dd, parsed_phrase, vrd)
                        If vrd.DeviceCount = 1 Then
                            qualified = True
                        ElseIf vrd.DeviceCount > 1 Then
                            qualified = False
                            sro.ResponseType = eResponseType.MULTIPLE_CANCELLED_DEVICE_NAMES
                        Else
                            qualified = False
                            sro.ResponseType = eResponseType.CANCELLED_DEVICE_NOT_FOUND
                        End If
                End Select
            End If 'name cleared
            ' Reached with qualified False when nothing matched, so no events are touched.
            If qualified = True Then
                'Now that we found the unique name, review all the Events in the DB and return all Events that fit this description as ints
                Dim EventH As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")
                Dim eacd As EvACT_DEVICE = Nothing
                Dim EvRefArray As New List(Of Integer)
                Dim evRef As Integer = 0
                Dim eventMatch As Boolean = False

                If EventH IsNot Nothing AndAlso EventH.Count > 0 Then
                    For Each e As EventClass In EventH
                        If e Is Nothing Then Continue For
                        ' Only events whose name contains "Delayed Action" (case-sensitive) are
                        ' candidates.
                        If e.Name.Contains("Delayed Action") = True Then
                            For Each act As EvAct_BASE In e.Actions.GetAll
                                If act.Action_Type = ACTION_TYPE.ACTION_DEVICE Then
                                    eacd = act
                                    If eacd.DVRefsContain(vrd.Ref) Then
                                        EvRefArray.Add(eacd.evRef)
                                        eventMatch = True
                                        ' At most one entry per event, even when several of its
                                        ' actions control the device.
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
                If eventMatch = False Then
                    sro.ResponseType = eResponseType.CANCELLED_EVENT_NOT_FOUND
                Else
                    'Remove all said Events
                    For Each evRef In EvRefArray
                        EventManager.RemoveEvent(evRef)
                    Next
                    sro.ResponseType = eResponseType.EVENT_CANCELLED_SUCCESS
                    ' Non-zero only when at least one event was removed; every other path returns
                    ' 0.
                    return_value = 93011
                End If

            End If

        Else
            ' The device list for quser was empty.
            sro.ResponseType = eResponseType.CANCELLED_DEVICE_NOT_FOUND
        End If
        Return return_value
    End Function

    Private Function ReplaceEventNames(ByVal Events As List(Of EventClass), ByRef parts() As String, ByRef parsed_phrase As String,
                                       ByRef sro As SpeechResponse) As Integer
        Dim evc As EventClass
        Dim i As Integer
        Dim StrVariation As String = ""
        Dim EventName As String
        Dim bMatchFound As Boolean
        Dim vrd As New EventMatch
        Dim WordCount As Integer = 0
        Dim sWDs() As String
        Dim iWDsSearchIndex() As Integer
        Dim phrase_search = parsed_phrase.ToLower
        ' Stays 1 unless a unique event name is found and replaced.
        Dim return_value As Integer = 1

        'See if Event match exists


        If Events.Count > 0 Then
            sro.ResponseType = eResponseType.EVENT_NOT_FOUND
            'See if there is a to lock the door
            For Each evc In Events
                ' Both operands are always evaluated, since And does not short-circuit.
                If (evc.MiscCheck(evMISC.VOICE_COMMAND) And evc.VoiceCommand <> "") Then
                    StrVariation = evc.VoiceCommand.ToLower
                Else
                    StrVariation = evc.Name.ToLower
                End If
                StrVariation = Replace(StrVariation, "-", " ")
                ' Unlike device names, underscores also become spaces here.
                StrVariation = Replace(StrVariation, "_", " ")
                StrVariation = StrVariation.Trim
                sWDs = StrVariation.Split(" "c)
                EventName = StrVariation
                ReDim iWDsSearchIndex(1)
                bMatchFound = False
                Do
                    'Set match name to shortest and most significant part of name so that we 
                    'do not pick up only first part of the name of the device that has a lot of words in it 
                    'Example1 of  "Computer   room Living   room"    will pick the    "Computer"
                    'Example2 of  "Living   room"    will pick the    "Living   room"    not  just the    "Living" 
                    WordCount = EventName.Split(" "c).Length 'Word count 
                    If phrase_search.Contains(EventName) Then
                        bMatchFound = True
                        ' More words always wins. With equal words a longer name wins, and an
                        ' equal or shorter one counts as a duplicate. Fewer words are ignored.
                        If WordCount > vrd.WordCount Then
                            vrd.Name = EventName
                            vrd.Ref = evc.evRef
                            vrd.WordCount = WordCount
                            vrd.EventCount = 1
                        ElseIf WordCount = vrd.WordCount Then
                            If EventName.Length > vrd.Name.Length Then
                                vrd.Name = EventName
                                vrd.Ref = evc.evRef
                                vrd.EventCount = 1
                            Else
                                vrd.EventCount += 1
                            End If
                        End If
                    Else
                        If iWDsSearchIndex(1) <> sWDs.GetUpperBound(0) AndAlso WordCount > 1 Then
                            If iWDsSearchIndex(0) = iWDsSearchIndex(1) Then
                                iWDsSearchIndex(1) = iWDsSearchIndex(1) + 1
                            Else
                                iWDsSearchIndex(0) = iWDsSearchIndex(0) + 1
                                iWDsSearchIndex(1) = iWDsSearchIndex(1) + 1
                            End If
                            EventName = ""
                            For i = 0 To sWDs.GetUpperBound(0)
                                EventName = EventName & sWDs(i)
                                If i <> iWDsSearchIndex(0) Then EventName = EventName & " "
                            Next i
                            EventName = Trim(EventName)
                        Else
                            Exit Do
                        End If
                    End If
                Loop Until bMatchFound
            Next 'evc

            'Check vrd and if count is > then check for time
            If vrd.Name <> "" Then 'Device name found
                ' Only a best match held by a single event is replaced; a tie leaves the phrase
                ' unchanged.
                If vrd.EventCount = 1 Then 'Prevent multiple trigerring of different Events that has the same phrasing for EventName
                    sro.ResponseType = eResponseType.EVENT_TRIGGER_SUCCESS
                    'Replace each unique event name with the EVREF:XXXX so that semantic processing can begin
                    parsed_phrase = Regex.Replace(parsed_phrase, Regex.Escape(vrd.Name), "EVREF:" & vrd.Ref.ToString, RegexOptions.IgnoreCase)
                    ' Classified by the first word of parts as passed in, before parts is rebuilt
                    ' below.
                    Select Case parts(0)
                        Case "at"
                            return_value = 92001
                        Case "in"
                            return_value = 92002
                        ' Month names map to 92003. "next" and weekday names share 92004.
                        Case "january", "february", "march", "april", "may", "june", "july", "august", _
                             "september", "october", "november", "december"
                            return_value = 92003
                        Case "next"
                            return_value = 92004
                        Case "monday", "tuesday", "wednesday", "thursday", "friday", "saturday", "sunday"
                            return_value = 92004
                        Case Else
                            return_value = 92005
                    End Select

                    'Recreate the parts array since the parsed_phrase was modified with Event replacement
                    parts = parsed_phrase.Split(" "c)

                Else
                    sro.ResponseType = eResponseType.MULTIPLE_EVENT_NAMES
                End If
            End If

        Else
            ' The event list passed in was empty.
            sro.ResponseType = eResponseType.EVENTS_NOT_FOUND
        End If

        Return return_value
    End Function

End Class
