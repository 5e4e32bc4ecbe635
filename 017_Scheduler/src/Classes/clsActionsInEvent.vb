' Keeps an event's actions in an ordered dictionary keyed "K" plus each action's Action_Order,
' stamps each action with the owning event's reference, and keeps the numbering consistent as
' actions are added, inserted or read back. All access to the dictionary goes through actionLock.
' The lock is taken again from inside other locked methods, which is allowed because SyncLock is
' re-entrant on the same thread. Add registers plug-in actions with EventManager. Add, Remove and
' ClearAll raise a configuration change for the event.
Option Strict On
Option Explicit On
Imports System.Runtime.Serialization

Namespace Classes
    <Serializable>
    Public Class clsActionsInEvent
        ''' <summary>
        ''' Marked optional, so data from version 1 leaves this Nothing after deserialization;
        ''' RenumberActions, GenerateActionOrder and GetAll recreate or guard against a Nothing
        ''' dictionary for that reason.
        ''' </summary>
        <OptionalField(VersionAdded:=2)>
        Public mvarActions As Specialized.OrderedDictionary
        Private mvarevRef As Integer
        <OptionalField(VersionAdded:=2)>
        Private actionLock As New Object
        ''' <summary>
        ''' False until the first GetAll call has re-sorted and renumbered the actions; after that
        ''' GetAll returns the stored order as it is.
        ''' </summary>
        <OptionalField(VersionAdded:=2)>
        Private loaded As Boolean

        ''' <summary>
        ''' Deserialization runs neither constructors nor field initializers, so without this
        ''' actionLock would be Nothing and every SyncLock would throw.
        ''' </summary>
        <OnDeserializing()>
        Private Sub SetActionLockDefault(ByVal sc As StreamingContext)
            actionLock = New Object()
        End Sub


        Public Sub New()
            mvarActions = New Specialized.OrderedDictionary()
        End Sub

        Public Sub New(ByVal evRef As Integer)
            mvarevRef = evRef
            mvarActions = New Specialized.OrderedDictionary()
        End Sub

        ''' <summary>
        ''' GetAll is called before the lock is taken, and on a first call it also renumbers the
        ''' actions.
        ''' </summary>
        Friend WriteOnly Property evRef() As Integer
            Set(ByVal value As Integer)
                mvarevRef = value
                Dim actions() As EvAct_BASE = GetAll()
                SyncLock actionLock
                    For Each act As EvAct_BASE In actions
                        If act IsNot Nothing Then act.evRef = mvarevRef
                    Next
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Numbers non-null actions consecutively in dictionary position order and leaves
        ''' SkipNumber unused so a caller can insert there. For example, three actions with
        ''' SkipNumber 1 become 0, 2 and 3. Null entries are dropped.
        ''' </summary>
        Friend Sub RenumberActions(Optional SkipNumber As Integer = -1)
            SyncLock actionLock
                Dim A As EvAct_BASE
                If mvarActions Is Nothing Then
                    mvarActions = New Specialized.OrderedDictionary()
                    Exit Sub
                End If
                If mvarActions.Count < 1 Then Exit Sub
                Dim actionCnt = 0
                Dim Actions As List(Of EvAct_BASE) = New List(Of EvAct_BASE)
                For j As Integer = 0 To mvarActions.Count - 1
                    A = CType(mvarActions(j), EvAct_BASE)
                    If A IsNot Nothing Then
                        If SkipNumber = actionCnt Then
                            actionCnt += 1
                        End If
                        A.Action_Order = actionCnt
                        actionCnt += 1
                        Actions.Add(A)
                    End If
                Next
                ' The keys have to be rebuilt because they embed the old Action_Order values.
                mvarActions.Clear()
                For Each a In Actions
                    Try
                        a.evRef = mvarevRef
                        mvarActions.Add("K" & a.Action_Order.ToString, a)
                    Catch ex As Exception
                    End Try
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns one more than the highest Action_Order, so orders 0 and 3 give 4. An empty
        ''' dictionary gives 0, and a Nothing dictionary is created and 0 is returned. Because the
        ''' running maximum starts at 0, actions whose orders are all negative give 1.
        ''' </summary>
        Public Function GenerateActionOrder() As Integer
            SyncLock actionLock
                If mvarActions Is Nothing Then
                    mvarActions = New Specialized.OrderedDictionary()
                    Exit Function
                End If
                If mvarActions.Count < 1 Then Return 0
                Dim i As Integer = 0
                Dim A As EvAct_BASE
                For j As Integer = 0 To mvarActions.Count - 1
                    A = CType(mvarActions(j), EvAct_BASE)
                    If A IsNot Nothing Then
                        If A.Action_Order > i Then
                            i = A.Action_Order
                        End If
                    End If
                Next
                i += 1
                Return i
            End SyncLock
        End Function
        ''' <summary>
        ''' Errors are logged rather than thrown. The change event is raised only when the action
        ''' was stored without an exception.
        ''' </summary>
        Public Sub Add(ByRef Act As EvAct_BASE)

            Try

                If Act Is Nothing Then Exit Sub

                Act.evRef = mvarevRef

                ' Plug-in actions get a UID if they have none (below 1) and are registered with
                ' EventManager. A failed registration is logged, but the action is still added.
                If Act.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then
                    Dim PlugInAct As EvACT_PLUGIN = Nothing
                    Try
                        PlugInAct = CType(Act, EvACT_PLUGIN)
                    Catch ex As Exception
                        PlugInAct = Nothing
                    End Try

                    If PlugInAct IsNot Nothing Then
                        If PlugInAct.mvarAI.UID < 1 Then
                            PlugInAct.mvarAI.UID = EventManager.GenActRef()
                        End If
                        Dim Status As clsEventManager.eTrigActRefStatus = clsEventManager.eTrigActRefStatus.Error_Unknown
                        Status = EventManager.AddActRef(Act)
                        If Status < clsEventManager.eTrigActRefStatus.Success Then
                            WriteMon("Error", "Failed to add action reference to event " & EventName(Act.evRef) & ", Plug-In action.  Status is " & Status.ToString, "", 0, "HomeSeer", 0, True)
                        End If
                    End If
                End If

                SyncLock actionLock
                ' A negative order means the action is appended after the current highest order.
                If (Act.Action_Order < 0) Then
                    Dim i As Integer = GenerateActionOrder()
                    Act.Action_Order = i
                    mvarActions.Add("K" & i.ToString, Act)
                Else
                    ' When the order is already taken, the later actions are shifted up to open a
                    ' gap. For example, orders 0, 1, 2 plus a new action with order 1 become 0, 2,
                    ' 3, and the new action is then inserted as K1.
                    If mvarActions.Contains("K" & Act.Action_Order.ToString()) Then
                        RenumberActions(Act.Action_Order)
                    End If
                    ' The order doubles as the dictionary position here, so it must lie between 0
                    ' and Count. Otherwise Insert throws and the outer handler logs it.
                    mvarActions.Insert(Act.Action_Order, "K" & Act.Action_Order.ToString, Act)
                End If
                End SyncLock

                SetConfigChangeEvent(ConfigChangeType.change_event, 0, mvarevRef, Delete_Add_Change.Change, "Event Action Added")

            Catch ex As Exception
                WriteMon("Error", "Adding action:" & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
        End Sub

        ''' <summary>
        ''' A missing key is ignored, but the change event is still raised. The remaining actions
        ''' are not renumbered, so a gap can stay in the orders.
        ''' </summary>
        Public Sub Remove(ByVal Action_Order As Integer)
            SyncLock actionLock
                If (mvarActions.Contains("K" & Action_Order.ToString())) Then
                    mvarActions.Remove("K" & Action_Order.ToString())
                End If
            End SyncLock

            SetConfigChangeEvent(ConfigChangeType.change_event, 0, mvarevRef, Delete_Add_Change.Change, "Event Action Removed")
        End Sub

        Public Function Count() As Integer
            Dim lcnt As Integer
            SyncLock actionLock
                lcnt = mvarActions.Count
            End SyncLock
            Return lcnt
        End Function

        ''' <summary>
        ''' The first call sorts actions by Action_Order and rebuilds the keys, numbering the actions
        ''' from 0 in that order, so orders 0 and 2 become 0 and 1 and actions that share an order
        ''' are all kept.
        ''' </summary>
        Public Function GetAll() As EvAct_BASE()
            SyncLock actionLock
                Dim Actions As List(Of EvAct_BASE) = New List(Of EvAct_BASE)
                Dim Act As EvAct_BASE = Nothing

                If mvarActions Is Nothing Then Return Actions.ToArray()

                ' Actions with a negative Action_Order never match any i in this loop, so they are
                ' left out of the result and of the rebuilt dictionary.
                If Not loaded Then
                    For i As Integer = 0 To GenerateActionOrder() - 1
                        For j As Integer = 0 To mvarActions.Count - 1
                            Act = CType(mvarActions(j), EvAct_BASE)
                            If Not Act Is Nothing Then
                                If Act.Action_Order = i Then
                                    If Act.Action_Type = ACTION_TYPE.ACTION_SPEAK Then
                                        Dim Act2 As EvACT_SPEAK = CType(Act, EvACT_SPEAK)
                                    End If
                                    Actions.Add(Act)
                                End If
                            End If
                        Next
                    Next

                    mvarActions.Clear()
                    For i As Integer = 0 To Actions.Count - 1
                        Actions(i).Action_Order = i
                        mvarActions.Add("K" & Actions(i).Action_Order.ToString, Actions(i))
                    Next
                    loaded = True
                Else
                    ' After the first call, the result follows dictionary position, which Add and
                    ' RenumberActions keep in step with the orders.
                    For i As Integer = 0 To mvarActions.Count - 1
                        Act = CType(mvarActions(i), EvAct_BASE)
                        If Act IsNot Nothing Then
                            Actions.Add(Act)
                        End If
                    Next
                End If



                Return Actions.ToArray()
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns Nothing when no action has that order; the indexer returns Nothing for a missing
        ''' key, and the handler covers a failed cast or a Nothing dictionary.
        ''' </summary>
        Public Function GetOne(ByVal Action_Order As Integer) As EvAct_BASE
            Try
                Dim Act As EvAct_BASE

                SyncLock actionLock
                    Act = CType(mvarActions("K" & Action_Order.ToString), EvAct_BASE)
                End SyncLock
                Return Act
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Clears the actions without resetting loaded.
        ''' </summary>
        Public Sub ClearAll()
            SyncLock actionLock
                mvarActions.Clear()
            End SyncLock

            SetConfigChangeEvent(ConfigChangeType.change_event, 0, mvarevRef, Delete_Add_Change.Change, "All Event Actions Removed")
        End Sub
    End Class
End Namespace
