' Searches scheduler events for text, and also provides helpers for comma-separated lists and for
' subnet checks on IPv4 and IPv6 addresses. SearchEvents takes every event from EventManager and
' sends chosen text fields through SearchUtil, the single matcher, so the rules for case and for
' regular expressions are the same for every field. For each hit it passes a field label to
' SearchWhereFrom, and device actions are looked up in DeviceListSync and given to SearchDevices.
' FixSubnet expands a partial dotted IPv4 address into an address and prefix length. SameSubnet
' compares the leading prefix bits of two parsed addresses.
Option Explicit On
Option Strict On
Imports System.Text.RegularExpressions

Partial Module Global_Utils

    ''' <summary>
    ''' Returns a SortedList keyed by "Group_Name_evRef", whose values are SearchResult objects
    ''' holding the matched event and a comma-separated list of the fields that matched. Only events
    ''' with at least one hit are added. Because SortedList orders by key, results come back sorted
    ''' by group text, then name, then reference.
    ''' </summary>
    Public Function SearchEvents(ByVal LookFor As String, Optional ByVal CaseSensitive As Boolean = False, Optional ByVal RegExpression As Boolean = False) As SortedList

        Dim ret As New SortedList
        ' A null or whitespace-only search term gives an empty list before any event is read, so
        ' callers always get a list object, never Nothing.
        If LookFor Is Nothing Then Return ret
        If LookFor.Trim = "" Then Return ret
        Dim evenL As Classes.EventClass = Nothing
        Dim devL As Classes.DeviceClass = Nothing

        Dim eventRefString As String = ""
        Try

            Dim retSel As SearchResult
            Dim events As List(Of Classes.EventClass)
            ' Both filter arguments ask EventManager for every group and type; a null or empty
            ' result ends the search with the empty list.
            events = EventManager.GetEvents("All Groups", "All Types")
            If events Is Nothing Then Return ret
            If events.Count < 1 Then Return ret

            For Each evenL In events
                If Not evenL Is Nothing Then
                    ' A fresh SearchResult per event keeps the labels of one event from leaking
                    ' into the next.
                    retSel = New SearchResult
                    ' Null group and name are replaced with "" on the event object itself, so the
                    ' key built below never fails on concatenation and later readers of the event
                    ' also see "".
                    If evenL.EvGroup.Group Is Nothing Then evenL.EvGroup.Group = ""
                    If evenL.Name Is Nothing Then evenL.Name = ""
                    ' The event reference is part of the key, so two events that share a group and
                    ' name still get distinct keys.
                    eventRefString = evenL.EvGroup.Group & "_" & evenL.Name & "_" & evenL.evRef.ToString

                    ' Begin --> Search Event Group
                    If SearchUtil(LookFor, evenL.EvGroup.Group, CaseSensitive, RegExpression) = True Then
                        ' Every label passed to SearchWhereFrom ends in ", "; the trailing
                        ' separator is trimmed once all fields are checked.
                        SearchWhereFrom(retSel, "Group, ")
                    End If
                    ' End <-- Search Event Group

                    If SearchUtil(LookFor, evenL.IOMisc, CaseSensitive, RegExpression) = True Then
                        SearchWhereFrom(retSel, "IOMisc, ")
                    End If

                    ' Begin --> Search Event Name
                    If SearchUtil(LookFor, evenL.Name, CaseSensitive, RegExpression) = True Then
                        SearchWhereFrom(retSel, "Name, ")
                    End If
                    ' End <-- Search Event Name


                    ' Begin --> Search Event Note
                    If SearchUtil(LookFor, evenL.UserNote, CaseSensitive, RegExpression) = True Then
                        SearchWhereFrom(retSel, "Note, ")
                    End If
                    ' End <-- Search Event Note

                    ' Begin --> Search Event Trigger
                    Dim oneTrig As Classes.EvTrig_BASE = Nothing
                    Dim oneCounterTrig As Classes.EvTrig_COUNTER
                    Dim oneTimerTrig As Classes.EvTrig_TIMER
                    Dim oneTimeTrig As Classes.EvTrig_TIME
                    Dim oneRecurTrig As Classes.EvTrig_RECURRING
                    Dim onePluginTrig As Classes.EvTrig_PLUGIN
                    Dim oneVoice As Classes.EvTrig_VOICE_REC
                    ' Triggers are looked at one by one by type, and DirectCast is safe here only
                    ' because each case casts to the class that matches its TriggerType value.
                    Dim triggers As Classes.EvTrig_BASE() = evenL.Triggers.GetAll
                    If Not triggers Is Nothing AndAlso triggers.Count >= 1 Then
                        For Each oneTrig In triggers
                            ' Value-change, mode, control and mirror-device triggers are skipped
                            ' outright. Counter and timer triggers search their names, time
                            ' triggers search the string form of ev_time, and voice triggers
                            ' search the command text. Recurring and plugin triggers are cast but
                            ' no field of theirs is searched.
                            Select Case oneTrig.TriggerType
                                Case Classes.TRIGGER_TYPE.TYPE_VALUE_CHANGE
                                    Continue For
                                Case Classes.TRIGGER_TYPE.TYPE_HSMODE
                                    Continue For
                                Case Classes.TRIGGER_TYPE.TYPE_CONTROL
                                    Continue For
                                Case Classes.TRIGGER_TYPE.TYPE_MIRROR_DEVICE
                                    Continue For
                                Case Classes.TRIGGER_TYPE.TYPE_COUNTER
                                    oneCounterTrig = DirectCast(oneTrig, Classes.EvTrig_COUNTER)
                                    If SearchUtil(LookFor, oneCounterTrig.CounterName, CaseSensitive, RegExpression) = True Then
                                        SearchWhereFrom(retSel, "Trigger Counter Name, ")
                                    End If
                                    Continue For
                                Case Classes.TRIGGER_TYPE.TYPE_TIMER
                                    oneTimerTrig = DirectCast(oneTrig, Classes.EvTrig_TIMER)
                                    If SearchUtil(LookFor, oneTimerTrig.TimerName, CaseSensitive, RegExpression) = True Then
                                        SearchWhereFrom(retSel, "Trigger Timer Name, ")
                                    End If
                                    Continue For
                                Case Classes.TRIGGER_TYPE.TYPE_TIME
                                    oneTimeTrig = DirectCast(oneTrig, Classes.EvTrig_TIME)
                                    ' CStr gives the time value in the current culture's format,
                                    ' so a match on, say, "7:30" depends on how that culture
                                    ' prints the value.
                                    If SearchUtil(LookFor, CStr(oneTimeTrig.ev_time), CaseSensitive, RegExpression) = True Then
                                        SearchWhereFrom(retSel, "Time, ")
                                    End If
                                    Continue For
                                Case Classes.TRIGGER_TYPE.TYPE_RECURRING
                                    oneRecurTrig = DirectCast(oneTrig, Classes.EvTrig_RECURRING)

                                    Continue For
                                Case Classes.TRIGGER_TYPE.TYPE_PLUGIN
                                    onePluginTrig = DirectCast(oneTrig, Classes.EvTrig_PLUGIN)
                                    Continue For
                                Case Classes.TRIGGER_TYPE.TYPE_VOICE_REC
                                    oneVoice = DirectCast(oneTrig, Classes.EvTrig_VOICE_REC)
                                    If SearchUtil(LookFor, oneVoice.VoiceCommand, CaseSensitive, RegExpression) = True Then
                                        SearchWhereFrom(retSel, "Voice Cmd, ")
                                    End If
                            End Select
                        Next
                    End If
                        ' End <-- Search Event Trigger


                        ' Begin --> Search Event Action
                        Dim actions() As Classes.EvAct_BASE = evenL.GetAllEventActionsForSearch
                        If Not actions Is Nothing AndAlso actions.Count > 0 Then
                            For Each oneAction As Classes.EvAct_BASE In actions
                                If Not oneAction Is Nothing Then

                                    ' Phone, wait, run-event, email-command, global-action and
                                    ' remove-delayed-device actions match empty cases and add no
                                    ' label. Audio, plugin, wave-file, cancel-event and
                                    ' remove-delayed-event actions are cast but none of their
                                    ' fields are searched.
                                    Select Case oneAction.Action_Type
                                        Case Classes.ACTION_TYPE.ACTION_PHONE
                                        Case Classes.ACTION_TYPE.ACTION_WAIT
                                        Case Classes.ACTION_TYPE.ACTION_RUN_EVENT
                                        Case Classes.ACTION_TYPE.ACTION_EMAIL_COMMAND
                                        Case Classes.ACTION_TYPE.ACTION_GLOBAL_ACTIONS
                                        Case Classes.ACTION_TYPE.ACTION_REMOVE_DELAYED_DV

                                        Case Classes.ACTION_TYPE.ACTION_DEVICE
                                            Dim oneDevActionEx As Classes.EvACT_DEVICE = Nothing
                                            Try
                                                ' A failed cast is caught and turned into Nothing,
                                                ' and the Continue For below then moves to the next
                                                ' action of this event rather than the next event,
                                                ' because the action loop is the innermost For.
                                                oneDevActionEx = DirectCast(oneAction, Classes.EvACT_DEVICE)
                                            Catch ex As Exception
                                                oneDevActionEx = Nothing
                                            End Try
                                            If oneDevActionEx Is Nothing Then Continue For
                                            Try
                                                Dim ret_devrefs As Integer() = Nothing
                                                Dim one_devAction As Classes.EvACT_DEVICE.clsDevAction = Nothing
                                                Dim dv_selections() As Classes.EvACT_DEVICE.clsDevAction
                                                ' Device references of 0 or below are dropped while
                                                ' the list is built, so only positive references are
                                                ' looked up.
                                                dv_selections = oneDevActionEx.DVGetAll

                                                If Not dv_selections Is Nothing AndAlso dv_selections.Count > 0 Then
                                                    Dim refList As New List(Of Integer)
                                                    For Each one_devAction In dv_selections
                                                        If Not one_devAction Is Nothing Then
                                                            If one_devAction.dvRef >= 1 Then
                                                                Try
                                                                    refList.Add(one_devAction.dvRef)
                                                                Catch ex As Exception
                                                                End Try
                                                            End If
                                                        End If
                                                    Next
                                                    ret_devrefs = refList.ToArray
                                                End If

                                                If Not ret_devrefs Is Nothing AndAlso ret_devrefs.Count > 0 Then
                                                    For Each oneDevRef As Integer In ret_devrefs ' these are the devices that we do something with
                                                        If oneDevRef >= 1 Then
                                                            devL = Nothing
                                                            Try
                                                                ' Devices are keyed in DeviceListSync as "K"
                                                                ' followed by the reference, so reference 42 is
                                                                ' looked up as "K42". A missing key or a failed cast
                                                                ' leaves devL as Nothing and that device is skipped.
                                                                devL = DirectCast(DeviceListSync.Item("K" & oneDevRef.ToString), Classes.DeviceClass)
                                                            Catch ex As Exception
                                                                devL = Nothing
                                                            End Try
                                                            If Not devL Is Nothing Then
                                                                ' The device is searched with the same term and
                                                                ' options through SearchDevices. The label is added
                                                                ' once for each matching device, so two matching
                                                                ' devices give "Device Action" twice.
                                                                If SearchDevices(LookFor, CaseSensitive, RegExpression, devL).Count > 0 Then
                                                                    SearchWhereFrom(retSel, "Device Action, ")
                                                                End If
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            Catch ex As Exception
                                            End Try

                                        Case Classes.ACTION_TYPE.ACTION_LAUNCH_APP
                                            Dim oneLaunchAppAction As Classes.EvACT_LAUNCH = Nothing
                                            Try
                                                oneLaunchAppAction = DirectCast(oneAction, Classes.EvACT_LAUNCH)
                                            Catch ex As Exception
                                                oneLaunchAppAction = Nothing
                                            End Try
                                            If Not oneLaunchAppAction Is Nothing Then
                                                ' The application path and its parameters are tested
                                                ' on their own, so a term found in both adds two
                                                ' labels.
                                                If SearchUtil(LookFor, oneLaunchAppAction.launch_application, CaseSensitive, RegExpression) = True Then
                                                    SearchWhereFrom(retSel, "Launch App, ")
                                                End If
                                                If SearchUtil(LookFor, oneLaunchAppAction.launch_application_params, CaseSensitive, RegExpression) = True Then
                                                    SearchWhereFrom(retSel, "Launch App Params, ")
                                                End If
                                            End If

                                        Case Classes.ACTION_TYPE.ACTION_CHANGE_AUDIO
                                            Dim oneAudioActionX As Classes.EvACT_CHANGE_AUDIO = Nothing
                                            Try
                                                oneAudioActionX = DirectCast(oneAction, Classes.EvACT_CHANGE_AUDIO)
                                            Catch ex As Exception
                                                oneAudioActionX = Nothing
                                            End Try
                                            If oneAudioActionX Is Nothing Then Continue For

                                        Case Classes.ACTION_TYPE.ACTION_PLUGIN
                                            Dim onePluginActionX As Classes.EvACT_PLUGIN = Nothing
                                            Try
                                                onePluginActionX = DirectCast(oneAction, Classes.EvACT_PLUGIN)
                                            Catch ex As Exception
                                                onePluginActionX = Nothing
                                            End Try
                                            If onePluginActionX Is Nothing Then Continue For

                                        Case Classes.ACTION_TYPE.ACTION_SCRIPT
                                            Dim oneScriptActionX As Classes.EvACT_SCRIPT = Nothing
                                            Try
                                                oneScriptActionX = DirectCast(oneAction, Classes.EvACT_SCRIPT)
                                            Catch ex As Exception
                                                oneScriptActionX = Nothing
                                            End Try
                                            If Not oneScriptActionX Is Nothing Then
                                                If SearchUtil(LookFor, oneScriptActionX.Script, CaseSensitive, RegExpression) = True Then
                                                    SearchWhereFrom(retSel, "Script Name, ")
                                                End If
                                            End If
                                        Case Classes.ACTION_TYPE.ACTION_SEND_EMAIL
                                            Dim oneSendEmailAction As Classes.EvACT_SEND_EMAIL = Nothing
                                            Try
                                                oneSendEmailAction = DirectCast(oneAction, Classes.EvACT_SEND_EMAIL)
                                            Catch ex As Exception
                                                oneSendEmailAction = Nothing
                                            End Try
                                            If Not oneSendEmailAction Is Nothing Then
                                                ' Subject, body and recipient are each tested, so
                                                ' one action can add up to three labels.
                                                If SearchUtil(LookFor, oneSendEmailAction.email_subject, CaseSensitive, RegExpression) = True Then
                                                    SearchWhereFrom(retSel, "EMail Subject, ")
                                                End If
                                                If SearchUtil(LookFor, oneSendEmailAction.email_body, CaseSensitive, RegExpression) = True Then
                                                    SearchWhereFrom(retSel, "EMail Body, ")
                                                End If
                                                If SearchUtil(LookFor, oneSendEmailAction.email_to, CaseSensitive, RegExpression) = True Then
                                                    SearchWhereFrom(retSel, "EMail To, ")
                                                End If
                                            End If

                                        Case Classes.ACTION_TYPE.ACTION_SPEAK
                                            Dim oneSpeakAction As Classes.EvACT_SPEAK = Nothing
                                            Try
                                                oneSpeakAction = DirectCast(oneAction, Classes.EvACT_SPEAK)
                                            Catch ex As Exception
                                                oneSpeakAction = Nothing
                                            End Try
                                            If Not oneSpeakAction Is Nothing Then
                                                If SearchUtil(LookFor, oneSpeakAction.speak_string, CaseSensitive, RegExpression) = True Then
                                                    SearchWhereFrom(retSel, "Speak Text, ")
                                                End If
                                            End If

                                        Case Classes.ACTION_TYPE.ACTION_WAVE_FILE
                                            Dim onePlayWaveAction As Classes.EvACT_PLAYAUDIOFILE = Nothing
                                            Try
                                                onePlayWaveAction = DirectCast(oneAction, Classes.EvACT_PLAYAUDIOFILE)
                                            Catch ex As Exception
                                                onePlayWaveAction = Nothing
                                            End Try
                                            If onePlayWaveAction Is Nothing Then Continue For

                                        Case Classes.ACTION_TYPE.ACTION_COUNTER
                                            Dim oneCounterAction As Classes.EvACT_COUNTER = Nothing
                                            Try
                                                oneCounterAction = DirectCast(oneAction, Classes.EvACT_COUNTER)
                                            Catch ex As Exception
                                                oneCounterAction = Nothing
                                            End Try
                                            If Not oneCounterAction Is Nothing Then
                                                If SearchUtil(LookFor, oneCounterAction.CounterName, CaseSensitive, RegExpression) = True Then
                                                    SearchWhereFrom(retSel, "Counter Name, ")
                                                End If
                                                ' The counter operation is searched through its
                                                ' ToString text, so a term can match the operation's
                                                ' name as well as the counter's own name.
                                                If SearchUtil(LookFor, oneCounterAction.CounterAction.ToString, CaseSensitive, RegExpression) = True Then
                                                    SearchWhereFrom(retSel, "Counter Action Type, ")
                                                End If
                                            End If

                                        Case Classes.ACTION_TYPE.ACTION_CANCEL_EVENT
                                            Dim oneCancelEventAction As Classes.EvACT_CANCEL_EVENT = Nothing
                                            Try
                                                oneCancelEventAction = DirectCast(oneAction, Classes.EvACT_CANCEL_EVENT)
                                            Catch ex As Exception
                                                oneCancelEventAction = Nothing
                                            End Try
                                            If oneCancelEventAction Is Nothing Then Continue For

                                        Case Classes.ACTION_TYPE.ACTION_REMOVE_DELAYED_EV
                                            Dim oneRemoveDelayedEventAction As Classes.EvACT_REM_DEL_DEVICE = Nothing
                                            Try
                                                oneRemoveDelayedEventAction = DirectCast(oneAction, Classes.EvACT_REM_DEL_DEVICE)
                                            Catch ex As Exception
                                                oneRemoveDelayedEventAction = Nothing
                                            End Try
                                            If oneRemoveDelayedEventAction Is Nothing Then Continue For

                                        Case Classes.ACTION_TYPE.ACTION_TIMER
                                            Dim oneTimerAction As Classes.EvACT_TIMER = Nothing
                                            Try
                                                oneTimerAction = DirectCast(oneAction, Classes.EvACT_TIMER)
                                            Catch ex As Exception
                                                oneTimerAction = Nothing
                                            End Try

                                            If Not oneTimerAction Is Nothing Then
                                                If SearchUtil(LookFor, oneTimerAction.TimerName, CaseSensitive, RegExpression) = True Then
                                                    SearchWhereFrom(retSel, "Timer Name, ")
                                                End If
                                                ' As with counters, the timer operation is matched
                                                ' by its string form as well as the timer name.
                                                If SearchUtil(LookFor, oneTimerAction.TimerAction.ToString, CaseSensitive, RegExpression) = True Then
                                                    SearchWhereFrom(retSel, "Timer Action Type, ")
                                                End If
                                            End If
                                    End Select
                                End If
                            Next
                        End If
                        ' End <-- Search Event Action

                        If evenL.EvGroup IsNot Nothing Then
                            Dim GlobalConditionCount As Integer = 0

                            If Not evenL.EvGroup.GlobalConditions Is Nothing Then
                                GlobalConditionCount = evenL.EvGroup.GlobalConditions.Count
                            End If
                        End If


                        ' Drops the final ", " left by the last label, so "Group, Name, " becomes
                        ' "Group, Name".
                        If retSel.WhereFrom.EndsWith(", ") = True Then
                            retSel.WhereFrom = retSel.WhereFrom.Substring(0, retSel.WhereFrom.Length - 2)
                        End If

                        ' An event is only added when at least one label was recorded, which is
                        ' what separates a hit from a miss.
                        If retSel.WhereFrom.Trim <> "" Then
                            Try
                                retSel.ev = evenL
                                ' SortedList.Add throws on a duplicate key. The empty Catch keeps
                                ' the first event stored under a key and silently drops any later
                                ' one with the same group, name and reference.
                                ret.Add(eventRefString, retSel)
                            Catch ex As Exception
                            End Try
                        End If
                End If
            Next
        Catch ex As Exception
            ' Any exception not caught closer to its source ends the whole search; it is logged,
            ' and the events collected up to that point are still returned.
            WriteMon("Error", "Exception processing devices in SearchDevices (" & Erl() & "): " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return ret
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Shared matcher for all fields: a null or whitespace-only term or field never matches, even
    ''' in regular-expression mode, so a pattern such as "\s" cannot match a blank field.
    ''' </summary>
    Private Function SearchUtil(ByVal LookFor As String, ByVal LookIn As String, Optional ByVal CaseSensitive As Boolean = False, Optional ByVal RegExpression As Boolean = False) As Boolean

        Dim MyOptions As RegexOptions

        If LookFor Is Nothing Then Return False
        If LookIn Is Nothing Then Return False
        If LookFor.Trim = "" Then Return False
        If LookIn.Trim = "" Then Return False

        ' Nothing converts to RegexOptions.None (value 0); one of the two branches below always
        ' replaces it.
        MyOptions = Nothing

        If CaseSensitive = True Then
            MyOptions = RegexOptions.None
        Else
            MyOptions = RegexOptions.IgnoreCase
        End If

        If RegExpression = True Then
            Try
                ' In regular-expression mode the term is used untrimmed, so spaces around it are
                ' part of the pattern. An invalid pattern throws while the Regex is built, and
                ' that is caught and reported as no match.
                Dim RegX As New System.Text.RegularExpressions.Regex(LookFor, MyOptions)
                Return RegX.IsMatch(LookIn)
            Catch ex As Exception
                Return False
            End Try
        Else
            If CaseSensitive = True Then
                ' In plain mode the term is trimmed and tested as a substring, so " Porch " is
                ' found in "Front Porch light".
                If LookIn.Contains(LookFor.Trim) Then Return True
            Else
                ' Both sides are lowercased for the case-insensitive test, so "PORCH" also matches
                ' "Front porch light".
                If LookIn.ToLower.Contains(LookFor.Trim.ToLower) Then Return True
            End If

        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns 1 if str_name matches any comma-separated item in str_list, and 0 otherwise; both
    ''' sides are trimmed before comparison. For example, "a, b ,c" with "b" gives 1.
    ''' </summary>
    Public Function SearchList(ByVal str_list As String, ByVal str_name As String) As Integer
        ' IsNullOrEmpty does not reject spaces, so a name of " " trims to "" and matches an empty
        ' item such as the middle one in "a,,b".
        If String.IsNullOrEmpty(str_list) Then Return 0
        If String.IsNullOrEmpty(str_name) Then Return 0
        Try
            Dim templist() As String

            templist = str_list.Split(","c)

            For num As Integer = 0 To UBound(templist)
                If templist(num).Trim = str_name.Trim Then Return 1
            Next
        Catch ex As Exception
            Return 0
        End Try
        Return 0
    End Function


    ''' <summary>
    ''' Replaces every item that equals str_search with str_replace, then rejoins the items with
    ''' commas and leaves out empty ones. Items are not trimmed, so " b" does not match "b".
    ''' </summary>
    Function ReplaceInList(ByVal str_list As String, ByVal str_search As String, ByVal str_replace As String) As String
        Dim list_holder() As String
        Dim r_index As Integer
        Dim ret_string As String = ""

        Try
            ' A null str_list makes Split throw; the Catch then returns str_list unchanged, which
            ' is Nothing.
            list_holder = str_list.Split(","c)
            For r_index = 0 To UBound(list_holder)
                If list_holder(r_index) = str_search Then list_holder(r_index) = str_replace
            Next

            For r_index = 0 To UBound(list_holder)
                ' Skipping empty items both removes deleted entries and tidies the list: "a,b,,c"
                ' with "b" replaced by "" becomes "a,c".
                If list_holder(r_index) <> "" Then
                    If ret_string = "" Then
                        ret_string = list_holder(r_index)
                    Else
                        ret_string = ret_string & "," & list_holder(r_index)
                    End If
                End If
            Next

        Catch ex As Exception
            Return str_list
        End Try

        Return ret_string
    End Function

    Function FixSubnet(ByRef AddressIn As String) As Array
        Dim retVal(1) As Object
        Dim myCount As Short

        Try
            retVal(0) = "0.0.0.0"
            retVal(1) = 32

            Dim retVals As Object()
            ReDim retVals(1)
            ' retVals starts as a copy of the defaults and receives the computed values, while
            ' retVal stays untouched for every fallback return.
            Array.Copy(retVal, retVals, 2)

            If AddressIn Is Nothing Then Return retVal
            If AddressIn = "" Then Return retVal

            ' A colon marks an IPv6 address and a slash marks an address that already carries a
            ' prefix; neither is expanded here.
            If AddressIn.Contains(":") = True Then Return retVal
            If AddressIn.Contains("/") = True Then Return retVal


            Dim temparray() As String = Split(AddressIn, ".")

            For myCount = 0 To CShort(UBound(temparray))
                ' Each part is normalised through Val, so "010" becomes "10", " 7 " becomes "7",
                ' and text such as "x" becomes "0". A value too large for Int32 throws and ends in
                ' the Catch, which returns the defaults.
                temparray(myCount) = Convert.ToInt32(Val(temparray(myCount).Trim)).ToString
            Next

            ' Count = 3 is  a /32 or /24
            ' Count = 2 is a /24
            ' Count = 1 is a /16
            ' count = 0 is a /8

            Select Case UBound(temparray)
                Case 3
                    retVals(0) = Join(temparray, ".")
                    If temparray(3) = "0" Or temparray(3) = "255" Then
                        retVals(1) = 24
                    Else
                        retVals(1) = 32
                    End If
                Case 2
                    retVals(0) = Join(temparray, ".") & ".0"
                    retVals(1) = 24
                Case 1
                    retVals(0) = Join(temparray, ".") & ".0.0"
                    retVals(1) = 16
                Case 0
                    retVals(0) = temparray(0) & ".0.0.0"
                    retVals(1) = 8
                Case Else
                    Return retVal
            End Select

            Dim IPChecked As Net.IPAddress = Nothing
            ' The expanded text is checked as a real address, so a part above 255, as in
            ' "300.1.1", sends back the defaults instead of an invalid address.
            If Not Net.IPAddress.TryParse(CStr(retVals(0)), IPChecked) Then Return retVal

            Return retVals
        Catch ex As Exception
            WriteMon("Error", "Exception in FixSubnet (" & Erl() & "):" & ex.Message, "", 0, "HomeSeer", 0, True)
            Return retVal
        End Try

    End Function

    ''' <summary>
    ''' True when RemoteAddress shares its first IPPrefix bits with LocalAddress. Unparsable input,
    ''' a prefix of zero or less, or a prefix longer than the compared length gives False.
    ''' </summary>
    Function SameSubnet(ByVal LocalAddress As String, ByVal IPPrefix As Integer, ByVal RemoteAddress As String) As Boolean
        Try

            Dim LocalIP As System.Net.IPAddress = Nothing
            Dim RemoteIP As System.Net.IPAddress = Nothing

            If IsNothing(LocalAddress) OrElse Not System.Net.IPAddress.TryParse(LocalAddress, LocalIP) Then
                Return False
            End If

            If IsNothing(RemoteAddress) OrElse Not System.Net.IPAddress.TryParse(RemoteAddress, RemoteIP) Then
                Return False
            End If

            If IsNothing(IPPrefix) OrElse IPPrefix <= 0 Then
                Return False
            End If

            If RemoteIP.Equals(System.Net.IPAddress.Loopback) Or RemoteIP.Equals(System.Net.IPAddress.IPv6Loopback) Then Return True

            ' An IPv4 address never matches an IPv6 address, even one that maps the same IPv4
            ' address.
            If LocalIP.AddressFamily <> RemoteIP.AddressFamily Then
                Return False
            End If

            Dim AddressLength As Integer = 32
            If RemoteIP.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                AddressLength = 32
            ElseIf RemoteIP.AddressFamily = System.Net.Sockets.AddressFamily.InterNetworkV6 Then
                ' For IPv6 only the first 64 bits are compared, so a prefix such as /96 or /128 is
                ' rejected as too long.
                AddressLength = 64
            Else
                Return False
            End If

            If (IPPrefix > AddressLength) Or (IPPrefix < 0) Then
                Return False
            End If

            ' The first IPPrefix bits in network order are True; BitArray holds each byte lowest bit first.
            Dim IPMaskTemp As New System.Collections.BitArray(AddressLength, False)
            For bitNum As Integer = 0 To IPPrefix - 1
                ' Network bit n lands at index (n \ 8) * 8 + 7 - (n Mod 8). For a prefix of 20,
                ' bits 0-7 fill indices 7 down to 0, bits 8-15 fill indices 15 down to 8, and bits
                ' 16-19 fill indices 23, 22, 21 and 20, which are the top four bits of the third
                ' byte.
                IPMaskTemp((bitNum \ 8) * 8 + 7 - (bitNum Mod 8)) = True
            Next
            Dim IPMask As System.Collections.BitArray = IPMaskTemp

            ' A BitArray built from address bytes holds each byte lowest bit first. That is the
            ' layout the mask above is built for.
            Dim LocalIPMask As New System.Collections.BitArray(LocalIP.GetAddressBytes())
            ' Setting Length to 64 cuts an IPv6 address down to its first eight bytes, to match
            ' the mask; for IPv4 the length is already 32.
            LocalIPMask.Length = AddressLength
            Dim RemoteIPMask As New System.Collections.BitArray(RemoteIP.GetAddressBytes())
            RemoteIPMask.Length = AddressLength

            ' And changes LocalIPMask and RemoteIPMask in place and returns them. The mask itself
            ' is only read, so IPMask is unchanged for the second call.
            Dim LocalIPMasked As System.Collections.BitArray = LocalIPMask.And(IPMask)
            Dim RemoteIPMasked As System.Collections.BitArray = RemoteIPMask.And(IPMask)

            For x As Integer = 0 To AddressLength \ 8 - 1
                ' Bytes are walked in order, and within each byte the index runs from high to low,
                ' so bits are visited in network order, most significant first.
                For y As Integer = x * 8 + 7 To x * 8 Step -1
                    If IPMask(y) Then
                        If LocalIPMasked(y) = RemoteIPMasked(y) Then
                            Continue For
                        Else
                            ' The first differing bit inside the prefix decides the result. For
                            ' 192.168.1.x against 192.168.2.x at /24, the third bytes differ at
                            ' the bit worth 2, so the answer is False.
                            Return False
                        End If
                    Else
                        Return True
                    End If
                Next
            Next

            ' Reached only when the prefix covers the whole compared length and every bit matched.
            Return True

        Catch ex As Exception
            ' An exception is logged and the method falls through to return False.
            WriteMon("Error", "In SameSubnet: " & ex.Message & " Line: " & Err.Erl.ToString, "", 0, "HomeSeer", 0, True)
        End Try

        Return False

    End Function

End Module
