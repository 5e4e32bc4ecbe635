''' <summary>
''' An ArrayList whose Add, Insert, Remove and RemoveAt overrides each take a lock on SyncRoot
''' before calling the base method. Members not overridden here run without that lock. Synchronized
''' wraps this instance in the framework's synchronized wrapper instead.
''' </summary>
Class ArrayListSync
    Inherits ArrayList

    Function Synchronized() As ArrayList

        Return ArrayList.Synchronized(Me)

    End Function

    Public Overrides Function Add(ByVal obj As Object) As Integer

        SyncLock Me.SyncRoot
            Return MyBase.Add(obj)
        End SyncLock

    End Function

    Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)

        SyncLock Me.SyncRoot
            MyBase.Insert(index, value)
        End SyncLock

    End Sub

    Public Overrides Sub Remove(ByVal obj As Object)

        SyncLock Me.SyncRoot
            MyBase.Remove(obj)
        End SyncLock

    End Sub

    Public Overrides Sub RemoveAt(ByVal index As Integer)

        SyncLock Me.SyncRoot
            MyBase.RemoveAt(index)
        End SyncLock

    End Sub

End Class
