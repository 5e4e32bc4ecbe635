' Finds the threads of running events in the shared gEventThreads table and aborts them, either
' for one configured event or for every event except the one that owns this action. Handle looks
' up the target and the owning event in EventManager, scans the table under gEventThreadsLock, and
' does the aborting after the lock is released. The settings page stores -2 for the "any event"
' choice, and ProcessPostUI turns that value into Cancel_ANY_Event; IsConfigured and FormatUI read
' the same two fields.
Imports System.Text
Imports System.Threading

Namespace Classes

    ''' <summary>
    ''' Stops an event that is running: one chosen event (Cancel_evRef) or, with Cancel_ANY_Event,
    ''' every running event but the one this action belongs to. Events that wait (a Wait action)
    ''' run on threads of their own, registered in gEventThreads under "Event_&lt;time&gt;_&lt;name&gt;";
    ''' those threads are aborted, which EventProcess reports as "cancelled by request".
    ''' </summary>
    <Serializable()>
    Public Class EvACT_CANCEL_EVENT
        Inherits EvAct_Common

        ''' <summary>
        ''' The event to cancel; -2 together with Cancel_ANY_Event for any event.
        ''' </summary>
        Public Cancel_evRef As Integer
        Public Cancel_ANY_Event As Boolean

        Public Overrides ReadOnly Property ActionName As String
            Get
                Return "Cancel a Running Event"
            End Get
        End Property

        Public Overrides ReadOnly Property Action_Type As ACTION_TYPE
            Get
                Return ACTION_TYPE.ACTION_CANCEL_EVENT
            End Get
        End Property

        Protected Overrides Function IsConfigured() As Boolean
            ' In "any" mode no event reference is needed, so the -2 kept in Cancel_evRef is never
            ' looked up.
            If Cancel_ANY_Event Then Return True
            Return Cancel_evRef > 0 AndAlso EventManager.GetEvent(Cancel_evRef) IsNot Nothing
        End Function

        ''' <summary>
        ''' Aborts the matching event threads; True when at least one was stopped.
        ''' </summary>
        Public Function Handle() As Boolean
            Dim owner As EventClass = EventManager.GetEvent(evRef)
            Dim target As EventClass = Nothing
            If Not Cancel_ANY_Event Then
                target = EventManager.GetEvent(Cancel_evRef)
                If target Is Nothing Then
                    WriteMon("Error", "Cancel event action: the event to cancel was not found: " & Cancel_evRef.ToString)
                    Return False
                End If
            End If
            ' Threads are collected under the lock and aborted after it is released, so the lock
            ' is held only for the scan; the thread running this action is never a candidate.
            Dim victims As New List(Of Thread)
            Dim current As Thread = Thread.CurrentThread
            SyncLock gEventThreadsLock
                For Each de As DictionaryEntry In gEventThreads
                    Dim th As Thread = TryCast(de.Value, Thread)
                    If th Is Nothing OrElse th Is current Then Continue For
                    Dim n As String = CStr(de.Key)
                    If Cancel_ANY_Event Then
                        ' The owner's threads are spared by key suffix: with an owner named Alarm,
                        ' a key Event_07:00_Alarm ends in _Alarm and is skipped.
                        If owner IsNot Nothing AndAlso n.EndsWith("_" & owner.Name) Then Continue For
                        victims.Add(th)
                    ElseIf n.EndsWith("_" & target.Name) Then
                        victims.Add(th)
                    End If
                Next
            End SyncLock
            For Each th As Thread In victims
                Try
                    ' A thread that has already finished is skipped, and a failed Abort is logged
                    ' while the loop goes on with the rest.
                    If th.IsAlive Then th.Abort()
                Catch ex As Exception
                    WriteMon("Error", "Cancel event action: " & ex.Message)
                End Try
            Next
            If victims.Count > 0 AndAlso (owner Is Nothing OrElse EvLog(owner)) Then
                WriteMon("Event", "Cancelled " & If(Cancel_ANY_Event, "all running events", "event " & EventName(target)))
            End If
            ' The result counts collected threads, not successful aborts, so it is True even if
            ' each of them had already ended.
            Return victims.Count > 0
        End Function

        Friend Overrides Function BuildUI(ByVal sUnique As String) As String
            Try
                ' When "any" is set, the list preselects the extra -2 entry; otherwise it
                ' preselects the stored reference.
                Return "Event: " & EventDropList("evref" & sUnique, If(Cancel_ANY_Event, -2, Cancel_evRef), "Any running event", -2)
            Catch ex As Exception
                Return "Error building Cancel Event UI: " & ex.Message
            End Try
        End Function

        Friend Overrides Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String
            Try
                Dim f As Dictionary(Of String, String) = PostFields(Data, ActionID)
                Dim s As String = Nothing
                ' An empty or non-numeric value leaves both fields as they were; any number other
                ' than -2 clears Cancel_ANY_Event.
                If f.TryGetValue("evref", s) AndAlso s <> "" Then
                    Dim r As Integer
                    If Integer.TryParse(s, r) Then
                        Cancel_ANY_Event = (r = -2)
                        Cancel_evRef = r
                    End If
                End If
            Catch ex As Exception
                Return "Error processing Cancel Event UI post: " & ex.Message
            End Try
            Return ""
        End Function

        Friend Overrides Function FormatUI() As String
            If Cancel_ANY_Event Then Return "Cancel any running event"
            Dim target As EventClass = EventManager.GetEvent(Cancel_evRef)
            If target Is Nothing Then Return "Cancel event (not yet set)"
            Return "Cancel event " & If(target.EvGroup Is Nothing, "", target.EvGroup.Group & ": ") & target.Name & " if it is running"
        End Function

    End Class

End Namespace
