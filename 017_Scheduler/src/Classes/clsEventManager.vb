Imports Scheduler.Global_Vars2

Namespace Classes

    ''' <summary>
    ''' The store of the event engine (Global_Vars2.EventManager): the events by reference, the
    ''' event groups, the named counters and timers, and the unique references of plug-in triggers
    ''' and actions. The configuration store (JsonDatabase, the old database importers) fills it at
    ''' start-up through AddEvent and the DBSet* calls and reads it back to save; the engine, the
    ''' web pages and the API look things up here. Every list is guarded by its own lock; the
    ''' Get* calls hand out copies of the lists (the objects in them are the stored ones).
    ''' </summary>
    Public Class clsEventManager

        ''' <summary>
        ''' Result of registering or removing a plug-in trigger or action reference. Callers treat
        ''' any value below 2 as a failure.
        ''' </summary>
        Public Enum eTrigActRefStatus
            Error_Unknown = 0
            Error_NotFound = 1
            Success = 2
        End Enum

        Private ReadOnly mvarEvents As New Dictionary(Of Integer, EventClass)
        Private ReadOnly mvarGroups As New Dictionary(Of Integer, EventGroup)
        Private ReadOnly mvarCounters As New List(Of clsCOUNTER)
        Private ReadOnly mvarTimers As New List(Of clsTIMER)
        Private ReadOnly mvarTrigRefs As New Dictionary(Of Integer, EvTrig_BASE)
        Private ReadOnly mvarActRefs As New Dictionary(Of Integer, EvAct_BASE)
        Private mvarLastTrigRef As Integer
        Private mvarLastActRef As Integer

        Private Const ALL_GROUPS As String = "All Groups"
        Private Const ALL_TYPES As String = "All Types"

#Region "Events"

        ''' <summary>
        ''' The number of events.
        ''' </summary>
        Public Function Count() As Integer
            SyncLock mvarEvents
                Return mvarEvents.Count
            End SyncLock
        End Function

        ''' <summary>
        ''' The event with this reference, Nothing when there is none.
        ''' </summary>
        Public Function GetEvent(ByVal evRef As Integer) As EventClass
            Dim ev As EventClass = Nothing
            SyncLock mvarEvents
                mvarEvents.TryGetValue(evRef, ev)
            End SyncLock
            Return ev
        End Function

        ''' <summary>
        ''' The first event (lowest reference) whose name is Name, case ignored; Nothing when there
        ''' is none.
        ''' </summary>
        Public Function GetEvent(ByVal Name As String) As EventClass
            If Name Is Nothing Then Return Nothing
            Dim n As String = Name.Trim
            For Each ev As EventClass In AllEvents()
                If String.Equals(ev.Name.Trim, n, StringComparison.OrdinalIgnoreCase) Then Return ev
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The event named Name in the group named Group (both case ignored); Nothing when there is
        ''' none. An empty group name matches an event in any group.
        ''' </summary>
        Public Function GetEvent(ByVal Group As String, ByVal Name As String) As EventClass
            If Name Is Nothing Then Return Nothing
            Dim n As String = Name.Trim
            Dim g As String = If(Group, "").Trim
            For Each ev As EventClass In AllEvents()
                If Not String.Equals(ev.Name.Trim, n, StringComparison.OrdinalIgnoreCase) Then Continue For
                If g = "" Then Return ev
                If ev.EvGroup IsNot Nothing AndAlso String.Equals(ev.EvGroup.Group.Trim, g, StringComparison.OrdinalIgnoreCase) Then Return ev
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Every event, in reference order.
        ''' </summary>
        Private Function AllEvents() As List(Of EventClass)
            Dim l As List(Of EventClass)
            SyncLock mvarEvents
                l = New List(Of EventClass)(mvarEvents.Values)
            End SyncLock
            l.RemoveAll(Function(e) e Is Nothing)
            l.Sort(Function(a, b) a.evRef.CompareTo(b.evRef))
            Return l
        End Function

        ''' <summary>
        ''' The events of a group ("All Groups" or a group name) and of a type ("All Types" or the
        ''' event's sType), in reference order.
        ''' </summary>
        Public Function GetEvents(ByVal Group As String, ByVal sType As String) As List(Of EventClass)
            Dim allGroups As Boolean = Group Is Nothing OrElse Group.Trim = "" OrElse String.Equals(Group.Trim, ALL_GROUPS, StringComparison.OrdinalIgnoreCase)
            Dim grp As EventGroup = Nothing
            If Not allGroups Then
                grp = GetEvGroup(Group)
                If grp Is Nothing Then Return New List(Of EventClass)
            End If
            Return FilterEvents(If(grp Is Nothing, -1, grp.Ref), allGroups, sType)
        End Function

        ''' <summary>
        ''' The events of the group with this reference and of a type ("All Types" or the event's
        ''' sType), in reference order.
        ''' </summary>
        Public Function GetEvents(ByVal GroupRef As Integer, ByVal sType As String) As List(Of EventClass)
            Return FilterEvents(GroupRef, False, sType)
        End Function

        Private Function FilterEvents(ByVal GroupRef As Integer, ByVal AnyGroup As Boolean, ByVal sType As String) As List(Of EventClass)
            Dim allTypes As Boolean = sType Is Nothing OrElse sType.Trim = "" OrElse String.Equals(sType.Trim, ALL_TYPES, StringComparison.OrdinalIgnoreCase)
            Dim l As New List(Of EventClass)
            For Each ev As EventClass In AllEvents()
                If Not AnyGroup AndAlso ev.mvarGroupRef <> GroupRef Then Continue For
                If Not allTypes AndAlso Not String.Equals(ev.sType.Trim, sType.Trim, StringComparison.OrdinalIgnoreCase) Then Continue For
                l.Add(ev)
            Next
            Return l
        End Function

        ''' <summary>
        ''' Stores the event under its reference (a reference below 1 gets a new one), replacing an
        ''' event with the same reference, and registers its plug-in triggers and actions.
        ''' </summary>
        Public Sub AddEvent(ByVal ev As EventClass)
            If ev Is Nothing Then Exit Sub
            If ev.evRef < 1 Then ev.evRef = GenEvRef()
            SyncLock mvarEvents
                mvarEvents(ev.evRef) = ev
            End SyncLock
            RegisterPlugInRefs(ev)
        End Sub

        ''' <summary>
        ''' Removes the event with this reference and its plug-in trigger references.
        ''' </summary>
        Public Sub RemoveEvent(ByVal evRef As Integer)
            Dim ev As EventClass = Nothing
            SyncLock mvarEvents
                If mvarEvents.TryGetValue(evRef, ev) Then mvarEvents.Remove(evRef)
            End SyncLock
            If ev Is Nothing Then Exit Sub
            Try
                For Each t As EvTrig_BASE In ev.Triggers.GetAll
                    Dim pt As EvTrig_PLUGIN = TryCast(t, EvTrig_PLUGIN)
                    If pt IsNot Nothing AndAlso pt.mvarTI.UID > 0 Then RemoveTrigRef(pt.mvarTI.UID)
                Next
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Empties the store of events (used before the store is loaded again). Groups, counters
        ''' and timers are replaced by their own DBSet* calls.
        ''' </summary>
        Public Sub RemoveAllEventsIHopeYouKnowWhatYouAreDoing()
            SyncLock mvarEvents
                mvarEvents.Clear()
            End SyncLock
            SyncLock mvarTrigRefs
                mvarTrigRefs.Clear()
            End SyncLock
            SyncLock mvarActRefs
                mvarActRefs.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' A reference no stored event uses (one above the highest).
        ''' </summary>
        Public Function GenEvRef() As Integer
            SyncLock mvarEvents
                Dim r As Integer = 0
                For Each k As Integer In mvarEvents.Keys
                    If k > r Then r = k
                Next
                Return r + 1
            End SyncLock
        End Function

        ''' <summary>
        ''' Name, or Name followed by " (n)" with the lowest n that no event uses. An empty name
        ''' starts from "New Event".
        ''' </summary>
        Public Function MakeNameUnique(ByVal Name As String) As String
            Dim baseName As String = If(Name, "").Trim
            If baseName = "" Then baseName = "New Event"
            If GetEvent(baseName) Is Nothing Then Return baseName
            Dim n As Integer = 1
            Do
                Dim candidate As String = baseName & " (" & n.ToString & ")"
                If GetEvent(candidate) Is Nothing Then Return candidate
                n += 1
            Loop
        End Function

        ''' <summary>
        ''' Renames the event with this reference from OldName to NewName; nothing happens when the
        ''' event is missing or its name is no longer OldName.
        ''' </summary>
        Public Sub RenameName(ByVal evRef As Integer, ByVal OldName As String, ByVal NewName As String)
            Dim ev As EventClass = GetEvent(evRef)
            If ev Is Nothing Then Exit Sub
            If Not String.Equals(ev.Name, If(OldName, ""), StringComparison.Ordinal) Then Exit Sub
            ev.Name = NewName
        End Sub

        ''' <summary>
        ''' The events with a trigger (in any trigger group) of this type, in reference order.
        ''' </summary>
        Public Function GetEventsWithTrigger(ByVal TrigType As TRIGGER_TYPE) As List(Of EventClass)
            Return EventsWhere(Function(t) t.TriggerType = TrigType)
        End Function

        ''' <summary>
        ''' The events with a counter trigger on the counter named CounterName (case ignored).
        ''' </summary>
        Public Function GetEventsWithCounterTrigger(ByVal CounterName As String) As List(Of EventClass)
            Dim n As String = If(CounterName, "").Trim
            Return EventsWhere(Function(t) t.TriggerType = TRIGGER_TYPE.TYPE_COUNTER AndAlso String.Equals(CStr(CObj(t).CounterName).Trim, n, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' The events with a device value trigger on the device dvRef or on any device.
        ''' </summary>
        Public Function GetEventsWithDeviceTrigger(ByVal dvRef As Integer) As List(Of EventClass)
            Return EventsWhere(Function(t) t.TriggerType = TRIGGER_TYPE.TYPE_VALUE_CHANGE AndAlso (CBool(CObj(t).AnyDevice) OrElse CInt(CObj(t).ev_trig_dvRef) = dvRef))
        End Function

        Private Function EventsWhere(ByVal Test As Func(Of EvTrig_BASE, Boolean)) As List(Of EventClass)
            Dim l As New List(Of EventClass)
            For Each ev As EventClass In AllEvents()
                Dim trigs() As EvTrig_BASE = Nothing
                Try
                    trigs = ev.Triggers.GetAll
                Catch ex As Exception
                End Try
                If trigs Is Nothing Then Continue For
                For Each t As EvTrig_BASE In trigs
                    If t Is Nothing Then Continue For
                    Dim hit As Boolean = False
                    Try
                        hit = Test(t)
                    Catch ex As Exception
                        hit = False
                    End Try
                    If hit Then
                        l.Add(ev)
                        Exit For
                    End If
                Next
            Next
            Return l
        End Function

        ''' <summary>
        ''' The events grouped by event group, for the events page. With SortByName the groups and
        ''' the events in them are in name order (otherwise reference order); with UseSelectors only
        ''' the events that match UserName's event selectors are listed. Groups without a listed
        ''' event are left out; events in no group come last, in a list of their own.
        ''' </summary>
        Public Function EventsbyGroup(ByVal SortByName As Boolean, ByVal UseSelectors As Boolean, ByVal UserName As String) As List(Of List(Of EventClass))
            Dim byGroup As New Dictionary(Of Integer, List(Of EventClass))
            For Each ev As EventClass In AllEvents()
                If UseSelectors AndAlso gSelectors IsNot Nothing Then
                    Dim ok As Boolean = True
                    Try
                        ok = gSelectors.MatchesSelectors(ev, UserName)
                    Catch ex As Exception
                        ok = True
                    End Try
                    If Not ok Then Continue For
                End If
                Dim gref As Integer = If(GetEvGroup(ev.mvarGroupRef) Is Nothing, 0, ev.mvarGroupRef)
                If Not byGroup.ContainsKey(gref) Then byGroup(gref) = New List(Of EventClass)
                byGroup(gref).Add(ev)
            Next
            Dim groups As New List(Of EventGroup)
            For Each gref As Integer In byGroup.Keys
                If gref <> 0 Then groups.Add(GetEvGroup(gref))
            Next
            If SortByName Then
                groups.Sort(Function(a, b) String.Compare(a.Group, b.Group, StringComparison.OrdinalIgnoreCase))
            Else
                groups.Sort(Function(a, b) a.Ref.CompareTo(b.Ref))
            End If
            Dim result As New List(Of List(Of EventClass))
            For Each g As EventGroup In groups
                result.Add(byGroup(g.Ref))
            Next
            If byGroup.ContainsKey(0) Then result.Add(byGroup(0))
            If SortByName Then
                For Each l As List(Of EventClass) In result
                    l.Sort(Function(a, b) String.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase))
                Next
            End If
            Return result
        End Function

        ''' <summary>
        ''' The event types (sType) in use, each as name and value, in name order.
        ''' </summary>
        Public Function TypeList() As Global_Enums.pair()
            Dim names As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each ev As EventClass In AllEvents()
                If ev.sType.Trim <> "" Then names.Add(ev.sType.Trim)
            Next
            Dim l As New List(Of Global_Enums.pair)
            For Each n As String In names
                Dim p As New Global_Enums.pair
                p.Name = n
                p.Value = n
                l.Add(p)
            Next
            Return l.ToArray
        End Function

#End Region

#Region "Groups"

        ''' <summary>
        ''' The group with this reference, Nothing when there is none.
        ''' </summary>
        Public Function GetEvGroup(ByVal GroupRef As Integer) As EventGroup
            Dim g As EventGroup = Nothing
            SyncLock mvarGroups
                mvarGroups.TryGetValue(GroupRef, g)
            End SyncLock
            Return g
        End Function

        ''' <summary>
        ''' The group named GroupName (case ignored), Nothing when there is none.
        ''' </summary>
        Public Function GetEvGroup(ByVal GroupName As String) As EventGroup
            If GroupName Is Nothing Then Return Nothing
            Dim n As String = GroupName.Trim
            For Each g As EventGroup In GetAllEvGroups()
                If String.Equals(g.Group.Trim, n, StringComparison.OrdinalIgnoreCase) Then Return g
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Every group, in reference order.
        ''' </summary>
        Public Function GetAllEvGroups() As List(Of EventGroup)
            Dim l As List(Of EventGroup)
            SyncLock mvarGroups
                l = New List(Of EventGroup)(mvarGroups.Values)
            End SyncLock
            l.RemoveAll(Function(g) g Is Nothing)
            l.Sort(Function(a, b) a.Ref.CompareTo(b.Ref))
            Return l
        End Function

        ''' <summary>
        ''' Every group, for the configuration store to save.
        ''' </summary>
        Public Function DBGetGroups() As EventGroup()
            Return GetAllEvGroups.ToArray
        End Function

        ''' <summary>
        ''' Replaces the groups with those read from the configuration store.
        ''' </summary>
        Public Function DBSetGroups(ByVal Groups() As EventGroup) As Boolean
            SyncLock mvarGroups
                mvarGroups.Clear()
                If Groups IsNot Nothing Then
                    For Each g As EventGroup In Groups
                        If g Is Nothing Then Continue For
                        If g.Ref < 1 Then g.Ref = NextGroupRef()
                        mvarGroups(g.Ref) = g
                    Next
                End If
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Stores the group (a reference below 1 gets a new one). A group already stored under the
        ''' same reference is kept as it is, so adding a known group again does nothing.
        ''' </summary>
        Public Sub AddGroup(ByVal Group As EventGroup)
            If Group Is Nothing Then Exit Sub
            SyncLock mvarGroups
                If Group.Ref < 1 Then Group.Ref = NextGroupRef()
                If Not mvarGroups.ContainsKey(Group.Ref) Then mvarGroups(Group.Ref) = Group
            End SyncLock
        End Sub

        ''' <summary>
        ''' A group reference no stored group uses (one above the highest).
        ''' </summary>
        Public Function GetUniqueEvGroupID() As Integer
            SyncLock mvarGroups
                Return NextGroupRef()
            End SyncLock
        End Function

        Private Function NextGroupRef() As Integer
            Dim r As Integer = 0
            For Each k As Integer In mvarGroups.Keys
                If k > r Then r = k
            Next
            Return r + 1
        End Function

        ''' <summary>
        ''' Gives the group with this reference a new name.
        ''' </summary>
        Public Sub RenameGroup(ByVal GroupRef As Integer, ByVal NewName As String)
            Dim g As EventGroup = GetEvGroup(GroupRef)
            If g IsNot Nothing Then g.Group = NewName
        End Sub

        ''' <summary>
        ''' True when an event belongs to the group named GroupName.
        ''' </summary>
        Public Function EvGroupInUse(ByVal GroupName As String) As Boolean
            Dim g As EventGroup = GetEvGroup(GroupName)
            If g Is Nothing Then Return False
            Return GetEvents(g.Ref, ALL_TYPES).Count > 0
        End Function

        ''' <summary>
        ''' Called after ev was moved out of the group named OldGroupName: that group is removed when
        ''' no event belongs to it any more and it holds no group conditions or actions.
        ''' </summary>
        Public Sub EvGroupChangeCheck(ByVal ev As EventClass, ByVal OldGroupName As String)
            If String.IsNullOrEmpty(OldGroupName) OrElse OldGroupName.Trim = "" Then Exit Sub
            Dim g As EventGroup = GetEvGroup(OldGroupName)
            If g Is Nothing Then Exit Sub
            If ev IsNot Nothing AndAlso ev.mvarGroupRef = g.Ref Then Exit Sub
            RemoveGroupIfUnused(g)
        End Sub

        ''' <summary>
        ''' Removes every group that no event belongs to and that holds no group conditions or
        ''' actions.
        ''' </summary>
        Public Sub RemoveOrphanGroups()
            For Each g As EventGroup In GetAllEvGroups()
                RemoveGroupIfUnused(g)
            Next
        End Sub

        Private Sub RemoveGroupIfUnused(ByVal g As EventGroup)
            If g Is Nothing Then Exit Sub
            If GetEvents(g.Ref, ALL_TYPES).Count > 0 Then Exit Sub
            Try
                If g.GlobalConditions IsNot Nothing AndAlso g.GlobalConditions.Count > 0 Then Exit Sub
                If g.GlobalActions IsNot Nothing AndAlso g.GlobalActions.GetAll IsNot Nothing AndAlso g.GlobalActions.GetAll.Length > 0 Then Exit Sub
            Catch ex As Exception
                Exit Sub
            End Try
            SyncLock mvarGroups
                mvarGroups.Remove(g.Ref)
            End SyncLock
        End Sub

#End Region

#Region "Triggers and actions"

        ''' <summary>
        ''' A new trigger of this type, Nothing for a type that has no trigger class.
        ''' </summary>
        Public Function CreateTrigger(ByVal TrigType As TRIGGER_TYPE) As EvTrig_BASE
            Select Case TrigType
                Case TRIGGER_TYPE.TYPE_TIME : Return New EvTrig_TIME
                Case TRIGGER_TYPE.TYPE_RECURRING : Return New EvTrig_RECURRING
                Case TRIGGER_TYPE.TYPE_DATE_DAY : Return New EvTrig_DATE_DAY
                Case TRIGGER_TYPE.TYPE_VALUE_CHANGE : Return New EvTrig_DEVICE_VALUE
                Case TRIGGER_TYPE.TYPE_POP_MAIL : Return New EvTrig_EMAIL
                Case TRIGGER_TYPE.TYPE_PHONE : Return New EvTrig_PHONE
                Case TRIGGER_TYPE.TYPE_VOICE_REC : Return New EvTrig_VOICE_REC
                Case TRIGGER_TYPE.TYPE_MANUAL : Return New EvTrig_MANUAL
                Case TRIGGER_TYPE.TYPE_COUNTER : Return New EvTrig_COUNTER
                Case TRIGGER_TYPE.TYPE_TIMER : Return New EvTrig_TIMER
                Case TRIGGER_TYPE.TYPE_MOON_PHASE : Return New EvTrig_MOON_PHASE
                Case TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS : Return New EvTrig_GLOBAL_CONDITIONS
                Case TRIGGER_TYPE.TYPE_PLUGIN : Return New EvTrig_PLUGIN
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' A new action of this type, Nothing for a type that has no action class.
        ''' </summary>
        Public Function CreateAction(ByVal ActType As ACTION_TYPE) As EvAct_BASE
            Select Case ActType
                Case ACTION_TYPE.ACTION_DEVICE : Return New EvACT_DEVICE
                Case ACTION_TYPE.ACTION_RUN_EVENT : Return New EvACT_RUN_EVENT
                Case ACTION_TYPE.ACTION_SPEAK : Return New EvACT_SPEAK
                Case ACTION_TYPE.ACTION_WAVE_FILE : Return New EvACT_PLAYAUDIOFILE
                Case ACTION_TYPE.ACTION_SCRIPT : Return New EvACT_SCRIPT
                Case ACTION_TYPE.ACTION_SEND_EMAIL : Return New EvACT_SEND_EMAIL
                Case ACTION_TYPE.ACTION_WAIT : Return New EvACT_WAIT
                Case ACTION_TYPE.ACTION_CANCEL_EVENT : Return New EvACT_CANCEL_EVENT
                Case ACTION_TYPE.ACTION_REMOVE_DELAYED_DV : Return New EvACT_REM_DEL_DEVICE
                Case ACTION_TYPE.ACTION_REMOVE_DELAYED_EV : Return New EvACT_REM_DEL_EVENT
                Case ACTION_TYPE.ACTION_LAUNCH_APP : Return New EvACT_LAUNCH
                Case ACTION_TYPE.ACTION_PHONE : Return New EvACT_PHONE
                Case ACTION_TYPE.ACTION_TIMER : Return New EvACT_TIMER
                Case ACTION_TYPE.ACTION_COUNTER : Return New EvACT_COUNTER
                Case ACTION_TYPE.ACTION_CHANGE_AUDIO : Return New EvACT_CHANGE_AUDIO
                Case ACTION_TYPE.ACTION_EMAIL_COMMAND : Return New EvACT_eMail_COMMAND
                Case ACTION_TYPE.ACTION_RECORD_VIDEO : Return New EvACT_RECORD_VIDEO
                Case ACTION_TYPE.ACTION_PLUGIN : Return New EvACT_PLUGIN
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' A plug-in trigger reference (UID) not yet handed out or registered.
        ''' </summary>
        Public Function GenTrigRef() As Integer
            SyncLock mvarTrigRefs
                Dim r As Integer = mvarLastTrigRef
                For Each k As Integer In mvarTrigRefs.Keys
                    If k > r Then r = k
                Next
                mvarLastTrigRef = r + 1
                Return mvarLastTrigRef
            End SyncLock
        End Function

        ''' <summary>
        ''' A plug-in action reference (UID) not yet handed out or registered.
        ''' </summary>
        Public Function GenActRef() As Integer
            SyncLock mvarActRefs
                Dim r As Integer = mvarLastActRef
                For Each k As Integer In mvarActRefs.Keys
                    If k > r Then r = k
                Next
                mvarLastActRef = r + 1
                Return mvarLastActRef
            End SyncLock
        End Function

        ''' <summary>
        ''' Registers a plug-in trigger under its UID (it replaces a trigger registered under the
        ''' same UID). Error_NotFound when Trig is not a plug-in trigger or has no UID.
        ''' </summary>
        Public Function AddTrigRef(ByVal Trig As EvTrig_BASE) As eTrigActRefStatus
            Try
                Dim pt As EvTrig_PLUGIN = TryCast(Trig, EvTrig_PLUGIN)
                If pt Is Nothing OrElse pt.mvarTI.UID < 1 Then Return eTrigActRefStatus.Error_NotFound
                SyncLock mvarTrigRefs
                    mvarTrigRefs(pt.mvarTI.UID) = Trig
                End SyncLock
                Return eTrigActRefStatus.Success
            Catch ex As Exception
                Return eTrigActRefStatus.Error_Unknown
            End Try
        End Function

        ''' <summary>
        ''' Forgets the plug-in trigger registered under UID; Error_NotFound when there is none.
        ''' </summary>
        Public Function RemoveTrigRef(ByVal UID As Integer) As eTrigActRefStatus
            SyncLock mvarTrigRefs
                If mvarTrigRefs.Remove(UID) Then Return eTrigActRefStatus.Success
            End SyncLock
            Return eTrigActRefStatus.Error_NotFound
        End Function

        ''' <summary>
        ''' Registers a plug-in action under its UID (it replaces an action registered under the same
        ''' UID). Error_NotFound when Act is not a plug-in action or has no UID.
        ''' </summary>
        Public Function AddActRef(ByVal Act As EvAct_BASE) As eTrigActRefStatus
            Try
                Dim pa As EvACT_PLUGIN = TryCast(Act, EvACT_PLUGIN)
                If pa Is Nothing OrElse pa.mvarAI.UID < 1 Then Return eTrigActRefStatus.Error_NotFound
                SyncLock mvarActRefs
                    mvarActRefs(pa.mvarAI.UID) = Act
                End SyncLock
                Return eTrigActRefStatus.Success
            Catch ex As Exception
                Return eTrigActRefStatus.Error_Unknown
            End Try
        End Function

        ''' <summary>
        ''' Registers the plug-in triggers and actions of an event that comes into the store.
        ''' </summary>
        Private Sub RegisterPlugInRefs(ByVal ev As EventClass)
            Try
                For Each t As EvTrig_BASE In ev.Triggers.GetAll
                    If TypeOf t Is EvTrig_PLUGIN Then AddTrigRef(t)
                Next
                For Each a As EvAct_BASE In ev.Actions.GetAll
                    If TypeOf a Is EvACT_PLUGIN Then AddActRef(a)
                Next
            Catch ex As Exception
            End Try
        End Sub

#End Region

#Region "Counters"

        Public Function GetCounters() As clsCOUNTER()
            SyncLock mvarCounters
                Return mvarCounters.ToArray
            End SyncLock
        End Function

        Public Function CounterCount() As Integer
            SyncLock mvarCounters
                Return mvarCounters.Count
            End SyncLock
        End Function

        ''' <summary>
        ''' The counter named Name (case ignored), Nothing when there is none.
        ''' </summary>
        Public Function CounterGet(ByVal Name As String) As clsCOUNTER
            If Name Is Nothing Then Return Nothing
            Dim n As String = Name.Trim
            SyncLock mvarCounters
                For Each c As clsCOUNTER In mvarCounters
                    If c IsNot Nothing AndAlso String.Equals(c.CounterName.Trim, n, StringComparison.OrdinalIgnoreCase) Then Return c
                Next
            End SyncLock
            Return Nothing
        End Function

        Public Function CounterExists(ByVal Name As String) As Boolean
            Return CounterGet(Name) IsNot Nothing
        End Function

        ''' <summary>
        ''' Adds the counter; False for Nothing or when a counter of that name exists.
        ''' </summary>
        Public Function AddCounter(ByVal Counter As clsCOUNTER) As Boolean
            If Counter Is Nothing Then Return False
            SyncLock mvarCounters
                If CounterExists(Counter.CounterName) Then Return False
                mvarCounters.Add(Counter)
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Removes the counter named Name; False when there is none.
        ''' </summary>
        Public Function CounterRemove(ByVal Name As String) As Boolean
            Dim c As clsCOUNTER = CounterGet(Name)
            If c Is Nothing Then Return False
            SyncLock mvarCounters
                Return mvarCounters.Remove(c)
            End SyncLock
        End Function

        ''' <summary>
        ''' Renames a counter; False when OldName is missing or NewName is taken by another counter.
        ''' </summary>
        Public Function CounterRename(ByVal OldName As String, ByVal NewName As String) As Boolean
            Dim c As clsCOUNTER = CounterGet(OldName)
            If c Is Nothing OrElse String.IsNullOrEmpty(NewName) Then Return False
            Dim other As clsCOUNTER = CounterGet(NewName)
            If other IsNot Nothing AndAlso other IsNot c Then Return False
            c.CounterName = NewName.Trim
            Return True
        End Function

        ''' <summary>
        ''' True when a counter trigger or a counter action of an event names the counter.
        ''' </summary>
        Public Function CounterInUse(ByVal Name As String) As Boolean
            Dim n As String = If(Name, "").Trim
            If GetEventsWithCounterTrigger(n).Count > 0 Then Return True
            For Each ev As EventClass In AllEvents()
                For Each a As EvAct_BASE In ActionsOf(ev)
                    Dim ca As EvACT_COUNTER = TryCast(a, EvACT_COUNTER)
                    If ca IsNot Nothing AndAlso String.Equals(If(ca.CounterName, "").Trim, n, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
            Next
            Return False
        End Function

        ''' <summary>
        ''' Replaces the counters with those read from the configuration store.
        ''' </summary>
        Public Function DBSetCounters(ByVal Counters() As clsCOUNTER) As Boolean
            SyncLock mvarCounters
                mvarCounters.Clear()
                If Counters IsNot Nothing Then
                    For Each c As clsCOUNTER In Counters
                        If c IsNot Nothing Then mvarCounters.Add(c)
                    Next
                End If
            End SyncLock
            Return True
        End Function

#End Region

#Region "Timers"

        Public Function GetTimers() As clsTIMER()
            SyncLock mvarTimers
                Return mvarTimers.ToArray
            End SyncLock
        End Function

        Public Function TimerCount() As Integer
            SyncLock mvarTimers
                Return mvarTimers.Count
            End SyncLock
        End Function

        ''' <summary>
        ''' The timer named Name (case ignored), Nothing when there is none.
        ''' </summary>
        Public Function TimerGet(ByVal Name As String) As clsTIMER
            If Name Is Nothing Then Return Nothing
            Dim n As String = Name.Trim
            SyncLock mvarTimers
                For Each t As clsTIMER In mvarTimers
                    If t IsNot Nothing AndAlso String.Equals(t.TimerName, n, StringComparison.OrdinalIgnoreCase) Then Return t
                Next
            End SyncLock
            Return Nothing
        End Function

        Public Function TimerExists(ByVal Name As String) As Boolean
            Return TimerGet(Name) IsNot Nothing
        End Function

        ''' <summary>
        ''' Adds the timer; False for Nothing, an empty name, or when a timer of that name exists.
        ''' </summary>
        Public Function AddTimer(ByVal Timer As clsTIMER) As Boolean
            If Timer Is Nothing OrElse Timer.TimerName = "" Then Return False
            SyncLock mvarTimers
                If TimerExists(Timer.TimerName) Then Return False
                mvarTimers.Add(Timer)
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Removes the timer named Name; False when there is none.
        ''' </summary>
        Public Function TimerRemove(ByVal Name As String) As Boolean
            Dim t As clsTIMER = TimerGet(Name)
            If t Is Nothing Then Return False
            SyncLock mvarTimers
                Return mvarTimers.Remove(t)
            End SyncLock
        End Function

        ''' <summary>
        ''' Renames a timer; False when OldName is missing or NewName is taken by another timer.
        ''' </summary>
        Public Function TimerRename(ByVal OldName As String, ByVal NewName As String) As Boolean
            Dim t As clsTIMER = TimerGet(OldName)
            If t Is Nothing OrElse String.IsNullOrEmpty(NewName) Then Return False
            Dim other As clsTIMER = TimerGet(NewName)
            If other IsNot Nothing AndAlso other IsNot t Then Return False
            t.TimerName = NewName
            Return True
        End Function

        ''' <summary>
        ''' True when a timer trigger or a timer action of an event names the timer.
        ''' </summary>
        Public Function TimerInUse(ByVal Name As String) As Boolean
            Dim n As String = If(Name, "").Trim
            For Each ev As EventClass In AllEvents()
                Dim trigs() As EvTrig_BASE = Nothing
                Try
                    trigs = ev.Triggers.GetAll
                Catch ex As Exception
                End Try
                If trigs IsNot Nothing Then
                    For Each t As EvTrig_BASE In trigs
                        Dim tt As EvTrig_TIMER = TryCast(t, EvTrig_TIMER)
                        If tt IsNot Nothing AndAlso String.Equals(If(tt.TimerName, "").Trim, n, StringComparison.OrdinalIgnoreCase) Then Return True
                    Next
                End If
                For Each a As EvAct_BASE In ActionsOf(ev)
                    Dim ta As EvACT_TIMER = TryCast(a, EvACT_TIMER)
                    If ta IsNot Nothing AndAlso String.Equals(If(ta.TimerName, "").Trim, n, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
            Next
            Return False
        End Function

        ''' <summary>
        ''' Replaces the timers with those read from the configuration store.
        ''' </summary>
        Public Function DBSetTimers(ByVal Timers() As clsTIMER) As Boolean
            SyncLock mvarTimers
                mvarTimers.Clear()
                If Timers IsNot Nothing Then
                    For Each t As clsTIMER In Timers
                        If t IsNot Nothing Then mvarTimers.Add(t)
                    Next
                End If
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Called every second by the clock (Trigger.HandleTimeChange). A timer here is a plain
        ''' stopwatch with no device of its own, so there is no device value to bring up to date.
        ''' </summary>
        Public Sub UpdateTimerDevices()
        End Sub

#End Region

        ''' <summary>
        ''' Called before the counters and timers are saved at shut-down: a counter change that the
        ''' trigger evaluator has not yet taken over (New_Value_Set) is committed, so the saved value
        ''' is the current one.
        ''' </summary>
        Public Sub CheckSpecialTriggers()
            For Each c As clsCOUNTER In GetCounters()
                If c IsNot Nothing Then c.Clear_New_Value_Set()
            Next
        End Sub

        Private Shared Function ActionsOf(ByVal ev As EventClass) As EvAct_BASE()
            Try
                Dim a() As EvAct_BASE = ev.Actions.GetAll
                If a IsNot Nothing Then Return a
            Catch ex As Exception
            End Try
            Return New EvAct_BASE() {}
        End Function

    End Class

End Namespace
