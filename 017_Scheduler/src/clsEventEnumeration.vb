' Gives COM-visible scripts a forward-only walk over the events in Global_Lists.EventListSL.
' RealNew copies the values into LocalCopy while holding the list's SyncRoot and records their
' count. GetNext then advances through that array and skips Nothing slots. It also sets
' CountChanged whenever the live list size no longer matches the snapshot. Restart rewinds the
' cursor and takes a fresh snapshot.
Option Strict On
Option Explicit On

''' <summary>
''' Snapshot enumerator over Global_Lists.EventListSL for scripts. GetNext walks a private array,
''' so adding or removing events mid-walk does not shift the cursor.
''' </summary>
<Serializable(), ComClass(clsEventEnumeration.ClassId, clsEventEnumeration.InterfaceId, clsEventEnumeration.EventsId)> Public Class clsEventEnumeration
    Inherits MarshalByRefObject

    ''' <summary>
    ''' ComClass uses these three GUIDs as the COM class, interface and events identifiers.
    ''' </summary>
    Public Const ClassId As String = "6CD7698C-5013-4286-B6FE-8555AD98CB44"
    Public Const InterfaceId As String = "A2A4C94D-7DAE-45B0-80E8-57D09D45819F"
    Public Const EventsId As String = "87579793-B11F-45E1-9FDB-988A3ABD95E5"

    Private CurrentIndex As Integer = -1
    Private TotalCount As Integer = -1
    Private bFinished As Boolean = True
    ''' <summary>
    ''' Stays True until a snapshot is taken from a non-empty list.
    ''' </summary>
    Private bChanged As Boolean = True

    Private LocalCopy() As Scheduler.Classes.EventClass

    Public ReadOnly Property Finished() As Boolean
        Get
            Return bFinished
        End Get
    End Property

    Public ReadOnly Property CountChanged() As Boolean
        Get
            Return bChanged
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        RealNew()
    End Sub

    Private Sub RealNew()
        Dim CurrentEvent As Scheduler.Classes.EventClass = Nothing

        ' With an empty list no array is built and Finished stays True, so GetNext returns Nothing
        ' at once.
        If Global_Lists.EventListSL.Count = 0 Then
            bFinished = True
        Else
            bFinished = False

            Try
                SyncLock Global_Lists.EventListSL.SyncRoot
                    ReDim LocalCopy(Global_Lists.EventListSL.Count - 1)
                    Dim FLIndex As Integer = 0
                    Dim entry As DictionaryEntry
                    For Each entry In Global_Lists.EventListSL
                        CurrentEvent = CType(entry.Value, Scheduler.Classes.EventClass)
                        LocalCopy(FLIndex) = CurrentEvent
                        FLIndex = FLIndex + 1
                    Next
                End SyncLock
            Catch ex As Exception
                WriteMon("Error", "EventEnumerator RealNew error, " + ex.Message + ", " + ex.Source, "")
            End Try

            ' TotalCount comes from the array bounds, e.g. five events give UBound 4 and a count
            ' of 5.
            TotalCount = UBound(LocalCopy) + 1

            bChanged = False
        End If
    End Sub

    Public Sub Restart()
        bFinished = False
        CurrentIndex = -1
        RealNew()
    End Sub

    Public Function [GetNext]() As Scheduler.Classes.EventClass
        Dim theEvent As Scheduler.Classes.EventClass = Nothing
        Dim fl As Boolean = False

        If bFinished Then Return Nothing
        ' The cursor is advanced before reading, so starting from -1 the first call reads slot 0.
        CurrentIndex = CurrentIndex + 1

        ' The check compares only counts, so adding one event and removing another leaves
        ' CountChanged False.
        If TotalCount <> Global_Lists.EventListSL.Count Then bChanged = True

        While True
            If CurrentIndex > TotalCount - 1 Then
                bFinished = True
                Return Nothing
            End If

            fl = False
            Try
                theEvent = LocalCopy(CurrentIndex)
            Catch ex As Exception
                fl = True
            End Try
            If theEvent Is Nothing Or fl = True Then
                CurrentIndex = CurrentIndex + 1
            Else
                Exit While
            End If

        End While

        ' With three events, the call that returns slot 2 also sets Finished, and the following
        ' call returns Nothing.
        If CurrentIndex = TotalCount - 1 Then bFinished = True

        Return theEvent
    End Function
End Class
