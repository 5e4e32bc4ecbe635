Option Strict Off
Option Explicit On

''' <summary>
''' One registration for core events (an entry of CBObjList): a plug-in (PIName, PIInstance, or
''' its ID), a script (Script, ScriptProc) or an object of the program (LocalObject,
''' LocalFunction), for the event types in the bit mask evtype; a generic event registration
''' also names its GenericType. A receiver that fails gets a strike; after MAX_STRIKES strikes the
''' registration is taken out of CBObjList.
''' </summary>
Friend Class objcb

    Public Const MAX_STRIKES As Integer = 5

    Public PIName As String = ""
    Public PIInstance As String = ""
    Public ID As String = ""
    Public evtype As Integer
    Public Script As String = ""
    Public ScriptProc As String = "Main"
    Public LocalObject As Object
    Public LocalFunction As String = ""
    Public GenericType As String = ""
    Private mStrikes As Integer

    Public ReadOnly Property Strikes As Integer
        Get
            Return mStrikes
        End Get
    End Property

    ''' <summary>
    ''' Counts a failed call. At MAX_STRIKES the registration is removed; that is done on another
    ''' thread, since the caller walks CBObjList while it counts.
    ''' </summary>
    Public Sub AddStrike()
        If Threading.Interlocked.Increment(mStrikes) <> MAX_STRIKES Then Exit Sub
        Dim who As String = If(PIName <> "", "plug-in " & PIName, If(Script <> "", "script " & Script, "callback " & LocalFunction))
        Threading.ThreadPool.QueueUserWorkItem(Sub(state)
                                                   Try
                                                       SyncLock CBObjList.SyncRoot
                                                           For i As Integer = CBObjList.Count - 1 To 0 Step -1
                                                               If CBObjList.GetByIndex(i) Is Me Then CBObjList.RemoveAt(i)
                                                           Next
                                                       End SyncLock
                                                       WriteMon("Warning", "Event callbacks of " & who & " removed after " & MAX_STRIKES.ToString & " failures.")
                                                   Catch ex As Exception
                                                   End Try
                                               End Sub)
    End Sub

End Class
