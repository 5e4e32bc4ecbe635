' Cancels pending delayed runs of a chosen event, as one action inside another event. The user
' picks the target from a drop-down of all events sorted by group and name, built as HTML by
' BuildUI or as DVSPair data by event_list. ProcessPostUI writes the posted choice into
' evRef_Remove once the event is confirmed to exist, and FormatUI and ActionConfigured later
' re-check that reference against EventManager. At run time Handle scans every event for copies
' whose name begins with the target's name plus " (delayed event)", then deletes each copy from
' the database and from EventManager.
Imports System.Runtime.Serialization
Imports System.Text
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler.Classes.DeviceActions
Imports Scheduler.AlvoTra

Namespace Classes

    ''' <summary>
    ''' evRef_Remove is marked OptionalField, so serialized data without that field still loads; the
    ''' field is then 0, which ActionConfigured and FormatUI treat as no event selected.
    ''' </summary>
    <Serializable>
    Public Class EvACT_REM_DEL_EVENT
        Implements EvAct_BASE

        ''' <summary>
        ''' Reference of the event that owns this action; Handle looks it up to decide whether to
        ''' log and aborts when it is gone.
        ''' </summary>
        Private mvarevref As Integer
        Private mvaraction_order As Integer
        Private mvarTriggerGroupID As Short

        ''' <summary>
        ''' Bit flags from evActMISC; Misc_Set ORs bits in, Misc_Clear masks them out, and
        ''' ActionConfigured keeps the ACTION_CONFIGURED bit in step with its result.
        ''' </summary>
        Private mvar_aMisc As UInt32
        ''' <summary>
        ''' Reference of the event whose delayed copies are cancelled; any value below 1, including
        ''' the -1 of the blank drop-down entry, means nothing is chosen.
        ''' </summary>
        <OptionalField(VersionAdded:=2)> Public evRef_Remove As Integer

        Private mvarActionAdvanced As Boolean

        Private mvarMessage As String = ""

        ''' <summary>
        ''' Kept out of JSON; the getter turns Nothing into "" because deserialization does not run
        ''' field initializers, so the field can arrive as Nothing.
        ''' </summary>
        <JsonIgnore>
        Public Property UIMessage As String Implements EvAct_BASE.UIMessage
            Get
                If mvarMessage Is Nothing Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(value As String) 'when set always wipes out previous message.
                If value Is Nothing Then
                    mvarMessage = ""
                Else
                    mvarMessage = value
                End If
            End Set
        End Property

        Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
            Get
                Return "Cancel a Delayed Event"
            End Get
        End Property

        ''' <summary>
        ''' True when any bit of CheckMisc is also set in the flags: with flags 6 and CheckMisc 4,
        ''' the And gives 4, which is nonzero and so True; with CheckMisc 1 it gives 0, so False.
        ''' </summary>
        Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            If (mvar_aMisc And CheckMisc) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Adds the given bits and leaves every other bit as it was.
        ''' </summary>
        Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
            mvar_aMisc = mvar_aMisc Or Misc
        End Sub
        ''' <summary>
        ''' Not Misc gives a mask with only the given bits cleared, so the other flags are kept.
        ''' </summary>
        Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
            mvar_aMisc = mvar_aMisc And (Not Misc)
        End Sub

        ''' <summary>
        ''' Reads or replaces the whole flag word at once, unlike Misc_Set and Misc_Clear, which
        ''' change single bits.
        ''' </summary>
        Public Property Misc() As UInt32 Implements EvAct_BASE.Misc
            Get
                Return mvar_aMisc
            End Get
            Set(ByVal Value As UInt32)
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

        ''' <summary>
        ''' With DefaultValue(0) and IgnoreAndPopulate, JSON output omits Action_Order when it is 0
        ''' and reading fills in 0 when the property is absent.
        ''' </summary>
        <System.ComponentModel.DefaultValue(0)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
            Get
                Return mvaraction_order
            End Get
            Set(ByVal Value As Integer)
                mvaraction_order = Value
            End Set
        End Property

        Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
            Get
                Return ACTION_TYPE.ACTION_REMOVE_DELAYED_EV
            End Get
        End Property

        ''' <summary>
        ''' Always reports True, and the setter discards whatever is assigned.
        ''' </summary>
        Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                Return True
            End Get
            Set(value As Boolean)
                'deprecated.
            End Set
        End Property

        ''' <summary>
        ''' Reading this property also updates the ACTION_CONFIGURED bit, so it changes state as
        ''' well as returning it. It is True only when evRef_Remove is positive and EventManager
        ''' returns an event for it; a lookup exception counts as not found.
        ''' </summary>
        Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                Dim ev As EventClass = Nothing
                Dim status As Boolean = False
                ' A non-positive reference fails at once without a lookup.
                If evRef_Remove < 1 Then
                    status = False
                Else
                    ev = Nothing
                    Try
                        ev = EventManager.GetEvent(evRef_Remove)
                    Catch ex As Exception
                        ev = Nothing
                    End Try
                    If ev IsNot Nothing Then
                        status = True
                    Else
                        status = False
                    End If
                End If
                ' The flag is set or cleared on every read, so a target that has since been
                ' removed clears a flag that was set earlier.
                If status = True Then
                    Misc_Set(evActMISC.ACTION_CONFIGURED)
                Else
                    Misc_Clear(evActMISC.ACTION_CONFIGURED)
                End If
                Return status
            End Get

        End Property

        ''' <summary>
        ''' Same entries as the BuildUI drop-down, returned as DVSPair items; the setter discards
        ''' any assigned list. On an exception the error is logged and whatever was already added is
        ''' returned.
        ''' </summary>
        Public Property event_list As List(Of DVSPair)
            Get
                Dim eList As New List(Of DVSPair)

                Try

                    Dim group_event_sort As System.Collections.SortedList
                    Dim Group_event_name As String
                    Dim trig_temp As EventClass
                    Dim cList As List(Of EventClass)

                    group_event_sort = New System.Collections.SortedList
                    Group_event_name = ""
                    ' When there are no events the result is an empty list, without even the blank
                    ' entry.
                    cList = EventManager.GetEvents("All Groups", "All Types")
                    If Not cList Is Nothing Then
                        If cList.Count > 0 Then

                            ' Blank first entry with value "-1"; its third argument is True, the
                            ' same flag later entries set only for the event matching
                            ' evRef_Remove.
                            eList.Add(New DVSPair(" ", "-1", True))

                            ' First pass: key each event by group label plus name in a SortedList,
                            ' so the second pass reads events ordered by that combined string,
                            ' which groups them by group name.
                            For Each trig_temp In cList
                                If Not trig_temp Is Nothing Then
                                    Group_event_name = ""
                                    If Not trig_temp.EvGroup Is Nothing Then
                                        ' A missing group name is written back as "" on the event
                                        ' object itself, so the repair outlasts this call.
                                        If trig_temp.EvGroup.Group Is Nothing Then trig_temp.EvGroup.Group = ""
                                        If String.IsNullOrEmpty(trig_temp.EvGroup.Group.Trim) Then
                                            Group_event_name = "(No Group Name) "
                                        Else
                                            Group_event_name = trig_temp.EvGroup.Group & " "
                                        End If
                                    Else
                                        Group_event_name = "(No Group Name) "
                                    End If

                                    ' A missing name is also written back on the event, as
                                    ' "Unnamed Event" plus its reference, so the second pass finds
                                    ' it already set.
                                    If trig_temp.Name Is Nothing Then trig_temp.Name = "Unnamed Event " & trig_temp.evRef.ToString
                                    Group_event_name &= trig_temp.Name
                                    ' Duplicate keys get "__" and the reference appended until
                                    ' unique: two "Lights Porch" events with refs 12 and 40 give
                                    ' keys "Lights Porch" and "Lights Porch__40". The loop repeats
                                    ' because a suffixed key can itself already exist.
                                    If group_event_sort.ContainsKey(Group_event_name) Then
                                        Do
                                            Group_event_name &= "__" & trig_temp.evRef.ToString
                                        Loop While group_event_sort.ContainsKey(Group_event_name)
                                    End If
                                    ' A failed Add is swallowed, and that event is left out of the
                                    ' list.
                                    Try
                                        group_event_sort.Add(Group_event_name, trig_temp)
                                    Catch
                                    End Try

                                End If
                            Next

                            ' Second pass rebuilds the visible label without the "__" suffix, so
                            ' events with equal names show the same text and differ only by their
                            ' reference value.
                            For i = 0 To group_event_sort.Count - 1 'go through list that is sorted by group name and make drop dowm
                                trig_temp = group_event_sort.GetByIndex(i)
                                If Not trig_temp Is Nothing Then
                                    Group_event_name = ""
                                    If Not trig_temp.EvGroup Is Nothing Then
                                        If trig_temp.EvGroup.Group Is Nothing Then trig_temp.EvGroup.Group = ""
                                        If String.IsNullOrEmpty(trig_temp.EvGroup.Group.Trim) Then
                                            Group_event_name = "(No Group Name) "
                                        Else
                                            Group_event_name = trig_temp.EvGroup.Group & " "
                                        End If
                                    Else
                                        Group_event_name = "(No Group Name) "
                                    End If
                                    If trig_temp.Name Is Nothing Then trig_temp.Name = "Unnamed Event"
                                    Group_event_name &= trig_temp.Name
                                    ' Value is the event reference as text; the entry is flagged
                                    ' when it matches the current evRef_Remove, so an existing
                                    ' choice shows as picked.
                                    eList.Add(New DVSPair(Group_event_name, trig_temp.evRef.ToString, IIf(trig_temp.evRef = evRef_Remove, True, False)))
                                End If
                            Next

                        End If
                    End If

                Catch ex As Exception
                    WriteMon("Error", "Exception in Remove Delayed EVENT Action/Build UI: " & ex.Message)
                End Try
                Return eList
            End Get
            Set(value As List(Of DVSPair))
            End Set
        End Property

        ''' <summary>
        ''' Builds the event picker HTML using the same two-pass sort as event_list. The control id
        ''' is "EventChoice" plus sUnique, and ProcessPostUI matches posted fields on the name
        ''' "EventChoice". On an exception the message is both logged and returned in the HTML.
        ''' </summary>
        Friend Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
            Dim stb As New StringBuilder()

            Try


                Dim group_event_sort As SortedList
                Dim Group_event_name As String
                Dim trig_temp As EventClass
                Dim sSelect As clsJQuery.jqDropList
                Dim cList As List(Of EventClass)


                group_event_sort = New SortedList
                Group_event_name = ""
                cList = EventManager.GetEvents("All Groups", "All Types")
                ' With no events, an error-styled message replaces the drop-down.
                If cList IsNot Nothing AndAlso cList.Count > 0 Then
                    sSelect = New clsJQuery.jqDropList("EventChoice" & sUnique, "Events", True)
                    sSelect.AddItem(" ", "-1", True)
                    For Each trig_temp In cList
                        If Not trig_temp Is Nothing Then
                            Group_event_name = ""
                            If Not trig_temp.EvGroup Is Nothing Then
                                If trig_temp.EvGroup.Group Is Nothing Then trig_temp.EvGroup.Group = ""
                                If String.IsNullOrEmpty(trig_temp.EvGroup.Group.Trim) Then
                                    Group_event_name = "(No Group Name) "
                                Else
                                    Group_event_name = trig_temp.EvGroup.Group & " "
                                End If
                            Else
                                Group_event_name = "(No Group Name) "
                            End If

                            If trig_temp.Name Is Nothing Then trig_temp.Name = "Unnamed Event " & trig_temp.evRef.ToString
                            Group_event_name &= trig_temp.Name
                            ' Same "__reference" suffixing as event_list, so two events with the
                            ' same group and name both reach the SortedList.
                            If group_event_sort.ContainsKey(Group_event_name) Then
                                Do
                                    Group_event_name &= "__" & trig_temp.evRef.ToString
                                Loop While group_event_sort.ContainsKey(Group_event_name)
                            End If
                            Try
                                group_event_sort.Add(Group_event_name, trig_temp)
                            Catch
                            End Try

                        End If
                    Next

                    For i = 0 To group_event_sort.Count - 1 'go through list that is sorted by group name and make drop dowm
                        trig_temp = group_event_sort.GetByIndex(i)
                        If Not trig_temp Is Nothing Then
                            Group_event_name = ""
                            If Not trig_temp.EvGroup Is Nothing Then
                                If trig_temp.EvGroup.Group Is Nothing Then trig_temp.EvGroup.Group = ""
                                If String.IsNullOrEmpty(trig_temp.EvGroup.Group.Trim) Then
                                    Group_event_name = "(No Group Name) "
                                Else
                                    Group_event_name = trig_temp.EvGroup.Group & " "
                                End If
                            Else
                                Group_event_name = "(No Group Name) "
                            End If
                            If trig_temp.Name Is Nothing Then trig_temp.Name = "Unnamed Event"
                            Group_event_name &= trig_temp.Name
                            ' Entry text is group label plus name; the value is the reference that
                            ' ProcessPostUI parses back.
                            sSelect.AddItem(Group_event_name, trig_temp.evRef.ToString, IIf(trig_temp.evRef = evRef_Remove, True, False))
                        End If
                    Next

                    stb.Append("Select Event: " & sSelect.Build())

                Else
                    stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(There are no events configured in the system.)</font>")
                End If

            Catch ex As Exception
                WriteMon("Error", "Exception in Remove Delayed EVENT Action/Build UI: " & ex.Message)
                stb.Append("Exception in Remove Delayed EVENT Action/Build UI: " & ex.Message)
            End Try


            Return stb.ToString
        End Function


        ''' <summary>
        ''' Reads URL-encoded form data posted from the BuildUI page. Fields named "id", fields
        ''' whose name Util_Get_Control_Info cannot decode, and fields for other action IDs are
        ''' skipped. The return value is "" on success or the error text after an exception.
        ''' </summary>
        Friend Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
            If StringIsNullOrEmpty(Data) Then Return ""
            Dim collection As System.Collections.Specialized.NameValueCollection

            Dim stb As New StringBuilder()
            Dim key As String, Fvalue As String
            Dim d_event As EventClass = Nothing
            Dim c_info As eventsPageBuilder.EventWebControlInfo

            Try
                collection = System.Web.HttpUtility.ParseQueryString(Data)
                If collection Is Nothing Then Return ""
                If collection.Count > 0 Then
                    For i = 0 To collection.Count - 1
                        key = collection.GetKey(i)
                        Fvalue = collection(key).Trim
                        If StringIsNullOrEmpty(key) Then
                            Continue For
                        End If
                        If key.Trim = "id" Then Continue For
                        c_info = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                        If c_info.Decoded = False Then Continue For
                        ' Several actions can share one posted form, so only fields tagged with
                        ' this ActionID are applied.
                        If c_info.TriggerORActionID <> ActionID Then Continue For

                        Select Case c_info.Name_or_ID
                            Case "EventChoice"
                                Dim ev_selected As Integer = -1
                                Try
                                    ' Val reads the leading number: "42" gives 42, while the blank
                                    ' entry's "-1" gives -1 and non-numeric text gives 0.
                                    ev_selected = Val(Fvalue.Trim)
                                Catch ex As Exception
                                    ev_selected = -1
                                End Try

                                ' A blank or non-positive choice leaves evRef_Remove as it was.
                                If ev_selected <= 0 Then
                                    Continue For
                                End If
                                d_event = Nothing
                                Try
                                    d_event = EventManager.GetEvent(ev_selected)
                                Catch
                                    d_event = Nothing
                                End Try
                                ' Only a reference that EventManager resolves to an existing event
                                ' is stored.
                                If d_event Is Nothing Then
                                    Continue For
                                End If
                                Me.evRef_Remove = ev_selected
                        End Select
                    Next

                End If


            Catch ex As Exception
                WriteMon("Error", "Exception in Remove Delayed EVENT Action/Process Post UI: " & ex.Message)
                stb.Append("Exception in Remove Delayed EVENT Action/Process Post UI: " & ex.Message)
            End Try

            Return stb.ToString
        End Function

        ''' <summary>
        ''' Returns the same text as FormatUI.
        ''' </summary>
        Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
            Return FormatUI()
        End Function

        ''' <summary>
        ''' Summary text in one of three forms: nothing selected when evRef_Remove is below 1, the
        ''' target's name when it still exists, or an error line when the lookup finds nothing or
        ''' throws.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI

            Dim stb As New StringBuilder
            Dim ev_selected As EventClass = Nothing

            Try
                If evRef_Remove < 1 Then
                    stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No Event Has Been Selected)</font>")
                Else

                    ev_selected = Nothing
                    Try
                        ev_selected = EventManager.GetEvent(evRef_Remove)
                    Catch
                        ev_selected = Nothing
                    End Try
                    If Not ev_selected Is Nothing Then
                        stb.Append("Remove Delayed Execution of Event " &
                           Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & EventName(ev_selected) & "</font>")
                    Else
                        stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No Event Has Been Selected or the Selected Event Is No Longer in the System)</font>")
                    End If
                End If

            Catch ex As Exception
                WriteMon("Error", "Exception in Remove Delayed EVENT Action/Format UI: " & ex.Message)
                stb.Append("Exception in Remove Delayed EVENT Action/Format UI: " & ex.Message)
            End Try


            Return stb.ToString

        End Function


        ''' <summary>
        ''' Runs the action and returns True only when at least one delayed copy was deleted. It
        ''' returns False when the target or owning event cannot be found, when the event scan
        ''' throws, or when no copy matches.
        ''' </summary>
        Public Function Handle() As Boolean
            'Cancel delayed execution of an event.

            Dim trig_event As Scheduler.Classes.EventClass = Nothing
            Dim tempEvent As Scheduler.Classes.EventClass = Nothing
            Dim s As String = ""
            Dim fnd As Boolean = False
            Dim del_events As New Collection

            Try
                ' s keeps the target's name for matching below; an exception from the lookup or
                ' from reading Name counts as not found.
                trig_event = EventManager.GetEvent(evRef_Remove)
                s = trig_event.Name
            Catch ex As Exception
                trig_event = Nothing
            End Try

            If trig_event Is Nothing Then
                WriteMon("Error", "Running event. Event not found")
                Handle = False
                Exit Function
            End If

            Try
                ' The owning event is needed only to decide through EvLog whether deletions get
                ' logged, but Handle still stops with False when it is missing.
                tempEvent = EventManager.GetEvent(evRef)
            Catch
                tempEvent = Nothing
            End Try

            If tempEvent Is Nothing Then
                Handle = False
                Exit Function
            End If
            Dim g As List(Of EventClass)
            Try
                g = EventManager.GetEvents("All Groups", "All Types")

                If g IsNot Nothing Then
                    If g.Count > 0 Then
                        For Each trig_event In g
                            If trig_event Is Nothing Then Continue For
                            ' The target itself is skipped, so only copies are deleted and never
                            ' the chosen event.
                            If trig_event.evRef = evRef_Remove Then Continue For
                            ' A copy matches when its name starts with the chosen event's name and
                            ' " (delayed event)", ignoring case. For example, target "Porch Light"
                            ' matches "Porch Light (Delayed Event)" and "Porch Light (Delayed
                            ' Event) (1)", the name MakeNameUnique gives a second pending copy.
                            If trig_event.Name.ToLower.StartsWith(s.ToLower & " (delayed event)") = False Then Continue For
                            If trig_event.Name.ToLower.Contains("(delayed event)") = False Then Continue For
                            ' Matches are gathered first and deleted in a second loop after the
                            ' scan finishes.
                            del_events.Add(trig_event)
                        Next
                    End If
                End If
            Catch ex As Exception
                WriteMon("Error", "EAE REMOVE_DELAYED_EV error-2, " & ex.Message)
                Handle = False
                Exit Function
            End Try

            ' Each copy is deleted from the database first and then from EventManager by its
            ' reference. A line is logged for each copy only when EvLog returns True for the
            ' owning event.
            If del_events.Count > 0 Then
                For Each trig_event In del_events
                    Database_Utils.DoDBConfigItem(DBDoWhat.DeleteEvent, Nothing, trig_event.evRef)
                    EventManager.RemoveEvent(trig_event.evRef)
                    If EvLog(tempEvent) Then WriteMon("Event", "Delayed Trigger Event Removed: " & trig_event.Name)
                Next
                fnd = True
            End If
            del_events = Nothing

            ' fnd is set only inside the deletion branch, so the result is True exactly when
            ' del_events held at least one copy.
            If fnd = True Then
                Handle = True
            Else
                Handle = False
            End If
        End Function

    End Class

End Namespace
