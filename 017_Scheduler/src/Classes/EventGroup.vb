Option Explicit On
Imports System.Runtime.Serialization
Imports Scheduler.Classes

Namespace Classes
''' <summary>
''' Event ACTION/TRIGGER container
''' </summary>
''' <remarks>So a group can be added to an event, and can be documented and updated, etc.  
''' It is a container for triggers and actions.</remarks>
<Serializable()>
Public Class EventGroup


  Private mvarGroup As String = ""
  Private mvarRef As Integer = (-1)
  ''' <summary>
  ''' All the actions in the event, as a group of child actions.
  ''' </summary>
  Public GlobalActions As New clsActionsInEvent(-1)
  ''' <summary>
  ''' All the conditions (triggers) in the event as a group of triggers.
  ''' </summary>
  Public GlobalConditions As New clsTriggersInEvent(-1)
  ''' <summary>
  ''' Event is being exported/imported so everything does not need checking, just group them together.
  ''' </summary>
  Friend EditAll As Boolean = False

  ''' <summary>
  ''' Ref stays -1 when EventManager is Nothing or GetUniqueEvGroupID throws. Any exception is
  ''' swallowed.
  ''' </summary>
  Public Sub New()
    Try
      If Not EventManager Is Nothing Then
        Me.mvarRef = EventManager.GetUniqueEvGroupID
      End If
    Catch ex As Exception

    End Try

  End Sub
  ''' <summary>
  ''' Version of the EventGroup class.
  ''' </summary>
  ReadOnly Property Version As Double
    Get
      Return (1.2)
    End Get
  End Property

  Public Property Group As String
    Get
      If Me.mvarGroup Is Nothing Then Me.mvarGroup = ""
      Return mvarGroup
    End Get
    Set(ByVal Value As String)
      If String.IsNullOrEmpty(Value) Then
        mvarGroup = ""
      Else
        ' Both single and double quotes are removed after StripHTML, so the stored name never
        ' contains ' or ".
        mvarGroup = Global_Utils.StripHTML(Value, False).Replace("'", "").Replace("""", "")
      End If
    End Set
  End Property
  ''' <summary>
  ''' Reference for the Group.
  ''' </summary>
  Public Property Ref As Integer
    Get
      Return mvarRef
    End Get
    Set(value As Integer)
      mvarRef = value
    End Set
  End Property

End Class


''' <summary>
''' Sort function that strips the leading key letter off of the group key to sort on number... not a string
''' </summary>
<Serializable()> Public Class TrigComparer : Implements IComparer

  ''' <summary>
  ''' Keys are "K" plus a group number. Only the number after the first character is compared, so
  ''' "K10" sorts after "K2", where string order would put it first. A key whose remainder is not
  ''' numeric throws from Convert.ToInt32. The Substring calls are late-bound on Object.
  ''' </summary>
  Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare

    x = x.Substring(1)
    y = y.Substring(1)

    Dim xInt As Integer = Convert.ToInt32(x)
    Dim yInt As Integer = Convert.ToInt32(y)

    Select Case xInt
      Case Is < yInt
        Return (-1)
      Case Is = yInt
        Return 0
      Case Is > yInt
        Return 1
      Case Else
    End Select
  End Function
End Class
End Namespace

Namespace Classes
''' <summary>
''' Triggers within an event object. (aka conditions)
''' </summary>
<Serializable()> Public Class clsTriggersInEvent

#Region "Trigger Object and Properties"
  ''' <summary>
  ''' Data serialized before version 2 lacks these fields and leaves them at Nothing and 0. The
  ''' parameterless constructor also leaves TrigGroups Nothing, which is why every member checks for
  ''' Nothing.
  ''' </summary>
  <OptionalField(VersionAdded:=2)> Public TrigGroups As SortedList
  <OptionalField(VersionAdded:=2)> Private mvarevRef As Integer

  Sub New()

  End Sub

  Sub New(ByVal evRef As Integer)
    Me.mvarevRef = evRef
    ' The TrigComparer keeps groups enumerating in numeric order, so index order matches group
    ' number order.
    TrigGroups = New SortedList(New Classes.TrigComparer)
  End Sub

  ''' <summary>
  ''' Setting the event reference also pushes it to every trigger, so the triggers stay tied to the
  ''' owning event.
  ''' </summary>
  Friend WriteOnly Property evRef() As Integer
    Set(ByVal Value As Integer)
      Me.mvarevRef = Value
      Dim aTrigList() As EvTrig_BASE = GetAll()
      For Each objTrig As EvTrig_BASE In aTrigList
        If Not objTrig Is Nothing Then objTrig.evRef = mvarevRef
      Next
    End Set
  End Property
#End Region

  ''' <summary>
  ''' Returns a List of triggers for the trigger group. tucked away in our triggers in a sorted list to make getting 
  ''' specific groupings of triggers easy.
  ''' </summary>
  ''' <param name="TriggerGroup">0 based OR'd collection of conditions.  AND is between groups.  So all conditions from group 0
  ''' must be met to include group 1 conditions for consideration of action execution.</param>
  ''' <returns>List of triggers similar to TRIGGER_INFO that are OR'd together, or nothing or empty list if no triggers.</returns>
  ''' <remarks>Note that all Trigger List functions depend on this one to create the list if the group is not yet existing.
  ''' If your using TriggerGroups directly, then you can make sure the group exists by using GetTrigGroup(xx) to create it
  ''' to start it.</remarks>
  Private Function GetTrigGroup(ByVal TriggerGroup As Short) As List(Of EvTrig_BASE)
    ' Looking up a group that does not exist creates an empty one. Callers that only read, such as
    ' CountInGroup and GetOne, can therefore add empty groups.
    If TriggerGroup < 0 Then Return Nothing
    If TrigGroups Is Nothing Then Return Nothing
    Dim sGroup As String = "K" & TriggerGroup.ToString
    Dim oTempList As List(Of EvTrig_BASE) = Nothing

    Try
      SyncLock TrigGroups.SyncRoot
        ' The indexer returns Nothing for a missing key. A value that is not a List(Of
        ' EvTrig_BASE) throws, is caught, and is then replaced.
        oTempList = DirectCast(TrigGroups(sGroup), List(Of EvTrig_BASE))
      End SyncLock
    Catch ex As Exception
      oTempList = Nothing
    End Try
    If oTempList Is Nothing Then
      oTempList = New List(Of EvTrig_BASE)
      Try
        SyncLock TrigGroups.SyncRoot
          ' The key may still exist holding Nothing or a value of the wrong type. Add throws on a
          ' duplicate key, so the key is removed first.
          TrigGroups.Remove(sGroup)
        End SyncLock
      Catch ex As Exception

      End Try
      Try
        SyncLock TrigGroups.SyncRoot
          TrigGroups.Add(sGroup, oTempList)
        End SyncLock

      Catch ex As Exception

      End Try

    Else
      If oTempList.Count = 0 Then

      End If

    End If
    Return oTempList
  End Function
  ''' <summary>
  ''' Add a trigger to the event.
  ''' </summary>
  ''' <param name="Trig">Set of structures like Devices that collectively have all the data about a specific trigger.
  ''' </param>
  ''' <remarks>Well, do I really need to document this?  To me, an eVENT (not this euphemism) is a TRIGGER
  ''' that has action(s) bound to it.  This is the trigger part!</remarks>
  Public Sub Add(ByRef Trig As Classes.EvTrig_BASE, Optional ByVal Index As Integer = (-1))
    Dim InsertAt As Integer = Index ' callers name the position Index
    If Trig Is Nothing Then Exit Sub
    ' A negative group number is treated as group 0.
    If Trig.TriggerGroupID < 0 Then Trig.TriggerGroupID = 0

    If Trig.TriggerType = TRIGGER_TYPE.TYPE_TIME Then
      ' always set seconds offset when adding, if it's a time type
      Dim tmp As Classes.EvTrig_TIME = Nothing

      Try
        tmp = CType(Trig, Classes.EvTrig_TIME)
      Catch ex As Exception
        tmp = Nothing
      End Try

      If Not tmp Is Nothing Then
        Global_Utils.SetSecOffset(tmp)
      End If

    End If
    Dim TempList As List(Of EvTrig_BASE) = Nothing
    TempList = GetTrigGroup(Trig.TriggerGroupID)
    If Not TempList Is Nothing Then
      ' The event reference is set before AddTrigRef so that the registered reference and the log
      ' message name this event.
      Trig.evRef = Me.mvarevRef
      If Trig.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
        Dim _trig_as_PlugTrig As EvTrig_PLUGIN = Nothing

        Try
          _trig_as_PlugTrig = CType(Trig, EvTrig_PLUGIN)
        Catch ex As Exception
          _trig_as_PlugTrig = Nothing
        End Try

        If Not _trig_as_PlugTrig Is Nothing Then

          ' A UID below 1 means none has been assigned yet. It is generated before AddTrigRef so
          ' the reference is registered under a real UID.
          If _trig_as_PlugTrig.mvarTI.UID < 1 Then

            _trig_as_PlugTrig.mvarTI.UID = EventManager.GenTrigRef()

          End If

          Dim eStatus As clsEventManager.eTrigActRefStatus = clsEventManager.eTrigActRefStatus.Error_Unknown
          eStatus = EventManager.AddTrigRef(Trig)

          ' Status values below 2 count as failure. The failure is only logged, and the trigger is
          ' still added to the group.
          If eStatus < clsEventManager.eTrigActRefStatus.Success Then
            WriteMon("Error", "Failed to add trigger reference to event " & Global_Utils.EventName(Trig.evRef) & ", Plug-In trigger.  Status is " & eStatus.ToString(), "", 0, "HomeSeer", 0, True)
          End If
        End If
      End If

      SyncLock TempList
        If InsertAt < 0 Then
          TempList.Add(Trig)
        Else
          ' Insert throws if InsertAt is greater than the group's count, and that exception is not
          ' caught here.
          TempList.Insert(InsertAt, Trig)
        End If
      End SyncLock

      ' now set the indicators
      If TempList.Count > 0 Then
        Dim tmpTrig As EvTrig_BASE = Nothing
        ' The first trigger in a group gets Condition False and the rest get True. This is
        ' recomputed after every insert because inserting at 0 changes which trigger is first.
        For I As Integer = 0 To TempList.Count - 1
          tmpTrig = TempList.Item(I)
          If Not tmpTrig Is Nothing Then
            If I = 0 Then
              tmpTrig.Condition = False
            Else
              tmpTrig.Condition = True
            End If
          End If
        Next
      End If
      Global_Utils.SetConfigChangeEvent(ConfigChangeType.change_event, 0, mvarevRef, Delete_Add_Change.Change, "Event Trigger Added")
      If Trig.TriggerType = TRIGGER_TYPE.TYPE_VOICE_REC Then
        ' Voice commands are rebuilt only when the added trigger is a voice-recognition trigger.
        gSpeech.CreateVoiceCommands()
      End If
    End If
  End Sub
  ''' <summary>
  ''' Remove a trigger to the event.
  ''' </summary>
  ''' <param name="Index">Index of the TRIGGER_INFO to be removed from the TrigGroups (Triggers) array.</param>
  ''' <param name="TriggerGroup">0 based OR'd collection of conditions.  AND is between groups.  So all conditions from group 0
  ''' must be met to include group 1 conditions for consideration of action execution.</param>
  ''' <remarks>Whatever the trigger is, remove it.  Not a big deal.</remarks>
  Public Sub RemoveAt(ByVal Index As Integer, ByVal GroupIdx As Short)
    Dim TriggerGroup As Short = GroupIdx ' callers name the group GroupIdx
    If TriggerGroup < 0 Then Exit Sub
    Dim TempList As List(Of EvTrig_BASE) = Nothing
    Dim atrig As EvTrig_BASE = Nothing
    Dim bCreateVoiceCommands As Boolean = False

    TempList = GetTrigGroup(TriggerGroup)
    ' An index outside the group returns without any change, although GetTrigGroup may already
    ' have created the group.
    If TempList Is Nothing OrElse (Index < 0 Or Index > (TempList.Count - 1)) Then Exit Sub

    Try
      atrig = TempList.Item(Index)
    Catch ex As Exception
      atrig = Nothing
    End Try
    If Not atrig Is Nothing Then

      Select Case atrig.TriggerType
        Case TRIGGER_TYPE.TYPE_COUNTER, TRIGGER_TYPE.TYPE_TIMER
          ' nothing more to do for now.

        Case TRIGGER_TYPE.TYPE_VOICE_REC
          bCreateVoiceCommands = True
        Case Else
          ' nothing to do

      End Select

      ' handle the PLUG IN specific part.
      If atrig.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then

        Dim PlugTrig As EvTrig_PLUGIN = Nothing

        Try
          PlugTrig = DirectCast(atrig, EvTrig_PLUGIN)
        Catch ex As Exception
          PlugTrig = Nothing
        End Try

        If Not PlugTrig Is Nothing Then

          ' A UID of 0 or less was never registered, so there is no reference to remove.
          If PlugTrig.mvarTI.UID > 0 Then

            Dim eStatus As clsEventManager.eTrigActRefStatus = clsEventManager.eTrigActRefStatus.Error_Unknown
            eStatus = EventManager.RemoveTrigRef(PlugTrig.mvarTI.UID)

            If eStatus < clsEventManager.eTrigActRefStatus.Success Then
              WriteMon("Error", "Failed to remove trigger reference from event " & Global_Utils.EventName(atrig.evRef) & ", Plug-In trigger.  Status is " & eStatus.ToString(), "", 0, "HomeSeer", 0, True)
            End If

          End If

        End If

      End If

      atrig = Nothing
      SyncLock TempList
        TempList.RemoveAt(Index)
      End SyncLock
    End If

    Try
      ' Groups are renumbered from 0 in sorted order, and empty groups are dropped. Each trigger's
      ' group ID, event reference and Condition flag is reset. For example, K0 (2 triggers), K1
      ' (0) and K3 (1) become K0 and K1, and the K3 trigger gets TriggerGroupID 1.
      Dim tmpList As New SortedList(New Classes.TrigComparer)
      Dim tmpTrig As List(Of EvTrig_BASE) = Nothing

      SyncLock TrigGroups.SyncRoot
      For I = 0 To TrigGroups.Count - 1
        tmpTrig = CType(TrigGroups.GetByIndex(I), List(Of EvTrig_BASE))
        If Not tmpTrig Is Nothing Then
          tmpList.Add(key:=TrigGroups.GetKey(I), value:=tmpTrig)
        End If
      Next
      TrigGroups.Clear()
      Dim MappedGroup As Integer = (-1)
      SyncLock TrigGroups
        For I = 0 To tmpList.Count - 1

          TempList = CType(tmpList.GetByIndex(I), List(Of EvTrig_BASE))
          If Not TempList Is Nothing Then
            If TempList.Count >= 1 Then
              MappedGroup += 1
              tmpTrig = New List(Of EvTrig_BASE)
              For I2 = 0 To TempList.Count - 1
                atrig = TempList.Item(I2)
                If Not atrig Is Nothing Then
                  atrig.TriggerGroupID = CShort(MappedGroup)
                  atrig.evRef = mvarevRef
                  If I2 = 0 Then
                    atrig.Condition = False
                  Else
                    atrig.Condition = True

                  End If
                  tmpTrig.Add(atrig)
                End If
              Next 'I2
              TrigGroups.Add(key:="K" & MappedGroup.ToString, value:=tmpTrig)

            End If

          End If
        Next
      End SyncLock
      End SyncLock
    Catch ex As Exception
      WriteMon("Error", "Triggers.RemoveAt Exception: " & ex.Message, "", 0, "HomeSeer", 0, True)

    End Try
    Global_Utils.SetConfigChangeEvent(ConfigChangeType.change_event, 0, mvarevRef, Delete_Add_Change.Change, "Event Trigger Removed")
    Try
      If bCreateVoiceCommands Then
        gSpeech.CreateVoiceCommands()
      End If
    Catch
      ' ignore any load, unload problems with VCs
    End Try
  End Sub

  ''' <summary>
  ''' Empty groups are counted too, as long as their list is not Nothing.
  ''' </summary>
  Public Function GroupCount() As Integer
    If TrigGroups Is Nothing Then Return 0
    If TrigGroups.Count < 1 Then Return 0
    Dim iCount As Integer
    For I = 0 To TrigGroups.Count - 1
      If Not CType(TrigGroups.GetByIndex(I), List(Of EvTrig_BASE)) Is Nothing Then
        iCount += 1
      End If
    Next
    Return iCount
  End Function

  ''' <summary>
  ''' Returns the number of the first empty group above 0; group 0 is never returned while other
  ''' groups exist. If no such group exists, Count is returned as the next number. For example, K0
  ''' (1) and K1 (0) give 1, while K0 (1) and K1 (2) give 2. Count is a free number only while keys
  ''' run from K0 without gaps, which RemoveAt keeps.
  ''' </summary>
  Public Function GetNextEmptyGroup() As Integer
    If TrigGroups Is Nothing Then Return 0

    Dim TempList As List(Of EvTrig_BASE) = Nothing
    Dim iVal As Integer
    Dim ereturn As Integer

    SyncLock TrigGroups
      If TrigGroups.Count < 1 Then Return 0
      For I As Integer = 0 To TrigGroups.Count - 1
        TempList = CType(TrigGroups.GetByIndex(I), List(Of EvTrig_BASE))

        If Not TempList Is Nothing Then

          Try
            iVal = CInt(Val(TrigGroups.GetKey(I).ToString.Substring(1).Trim()))

          Catch ex As Exception
            iVal = (-1)
          End Try

          If TempList.Count < 1 And iVal > 0 Then
            Return iVal
          End If

        End If

      Next
      ereturn = TrigGroups.Count '  add a new one
    End SyncLock

    Return ereturn

  End Function

  ''' <summary>
  ''' Count the conditions in all the groups.
  ''' </summary>
  ''' <returns>The count of all triggers in all groups. </returns>
  Public Function Count() As Integer
    If TrigGroups Is Nothing Then Return 0
    Dim TempList As List(Of EvTrig_BASE) = Nothing
    Dim lReturn As Integer

    SyncLock TrigGroups.SyncRoot
      If TrigGroups.Count < 1 Then Return 0

      For I As Integer = 0 To TrigGroups.Count - 1
        TempList = CType(TrigGroups.GetByIndex(I), List(Of EvTrig_BASE))

        If Not TempList Is Nothing Then
          lReturn += TempList.Count
        End If

      Next

    End SyncLock

    Return lReturn
  End Function
  
  ''' <summary>
  ''' Count the triggers in the group.
  ''' </summary>
  ''' <param name="TrigGroup">Group of triggers to find out how many there are wihin the group.</param>
  ''' <returns>Count of triggers within the group.  Will return zero if no triggers in group, or group is not set.</returns>
  Public Function CountInGroup(ByVal GroupIdx As Short) As Integer
    Dim TrigGroup As Short = GroupIdx ' callers name the group GroupIdx
    Dim TempList As List(Of EvTrig_BASE) = Nothing
    ' This creates the group if it is missing, so a count of 0 can leave an empty group behind.
    TempList = GetTrigGroup(TrigGroup)
    If TempList Is Nothing Then Return 0
    If TempList.Count < 0 Then Return 0
    Return TempList.Count
  End Function
  ''' <summary>
  ''' Returns all trigger condition(s) within all groups in the event.
  ''' </summary>
  ''' <returns>An array of triggers, empty if there are no triggers setup.</returns>
  ''' <remarks>This function is used to show all the triggers in all the groups... so it
  ''' grabs it all.</remarks>
  Public Function GetAll() As Classes.EvTrig_BASE()
    ' Triggers are flattened in group order, then by position within each group. Nothing entries
    ' are skipped.
    Dim ANS As New List(Of Classes.EvTrig_BASE)
    Dim TempList As List(Of EvTrig_BASE) = Nothing
    If TrigGroups Is Nothing Then Return ANS.ToArray
    SyncLock TrigGroups
      If TrigGroups.Count < 1 Then Return ANS.ToArray

      For I As Integer = 0 To TrigGroups.Count - 1
        TempList = CType(TrigGroups.GetByIndex(I), List(Of EvTrig_BASE))
        If Not TempList Is Nothing Then

          For Each atrig In TempList
            If Not atrig Is Nothing Then
              ANS.Add(atrig)
            End If
          Next
        End If
      Next
    End SyncLock
    Return ANS.ToArray
  End Function

  ''' <summary>
  ''' Returns all triggers of the given type.
  ''' </summary>
  ''' <returns>Triggers of the given type.  Will return an empty list if there are no TrigType triggers present in the event.</returns>
  ''' <remarks>If the TrigType is undefined, then the list is empty anyway.</remarks>
  Public Function GetAllOf(ByVal TrigType As TRIGGER_TYPE) As List(Of EvTrig_BASE)
    Dim AllTrigs() As EvTrig_BASE = GetAll()
    Dim ReturnTrigs As New List(Of EvTrig_BASE)

    For Each Trig In AllTrigs

      If Not Trig Is Nothing Then
        If Trig.TriggerType = TrigType Then
          ReturnTrigs.Add(Trig)
        End If
      End If

    Next

    Return ReturnTrigs
  End Function

  ''' <summary>
  ''' Gets all triggers in the group, except for the one at count 0, to make UI building easier and the main trigger can remain standalone as EvTrig_BASE typed.
  ''' </summary>
  ''' <param name="TriggerGroup">Group to search.</param>
  ''' <returns>Array of triggers, empty if there are none or there is only one trigger setup.</returns>
  ''' <remarks>Does not send the main trigger in the group.</remarks>
  Public Function GetAllButMain(ByVal TriggerGroup As Short) As Classes.EvTrig_BASE()
    Dim tmp As New List(Of Classes.EvTrig_BASE)
    Dim tmpList As List(Of EvTrig_BASE) = Nothing
    tmpList = GetTrigGroup(TriggerGroup)
    If tmpList Is Nothing Then Return tmp.ToArray
    ' A group with only its main trigger gives an empty array, and so does an empty group.
    If tmpList.Count = 1 Then Return tmp.ToArray
    SyncLock tmpList
      For I = 1 To tmpList.Count - 1
        tmp.Add(tmpList(I))
      Next
    End SyncLock
    Return tmp.ToArray
  End Function


  ''' <summary>
  ''' Get a specific trigger in a group.
  ''' </summary>
  ''' <param name="Index">Index of the trigger into the array of triggers.</param>
  ''' <param name="TriggerGroup">Group to search.</param>
  ''' <returns>Nothing or trigger at Index</returns>
  ''' <remarks>Gets a specific trigger that may not be the first one in a given category.</remarks>
  Public Function GetOne(ByVal Index As Integer, ByVal GroupIdx As Short) As Classes.EvTrig_BASE
    Dim TriggerGroup As Short = GroupIdx ' callers name the group GroupIdx
    Dim TempList As List(Of EvTrig_BASE) = Nothing

    Try
      TempList = GetTrigGroup(TriggerGroup)
      If TempList Is Nothing Then Return Nothing
      ' An index out of range throws, is caught, and gives Nothing.
      Return TempList(Index)
    Catch ex As Exception

    End Try
    Return Nothing
  End Function
  ''' <summary>
  ''' Returns the main (first) trigger of each group in the event.
  ''' </summary>
  Public Function GetAllMains() As Classes.EvTrig_BASE()

    Dim AllGroupTriggers As New List(Of Classes.EvTrig_BASE)

    Try
      Dim TempList As List(Of EvTrig_BASE) = Nothing
      If TrigGroups Is Nothing Then Return AllGroupTriggers.ToArray
      SyncLock TrigGroups.SyncRoot
        If TrigGroups.Count < 1 Then Return AllGroupTriggers.ToArray
        For I As Integer = 0 To TrigGroups.Count - 1
          TempList = CType(TrigGroups.GetByIndex(I), List(Of EvTrig_BASE))

          If Not TempList Is Nothing Then
            If TempList.Count >= 1 Then
              AllGroupTriggers.Add(TempList.Item(0))
            End If
          End If
        Next
      End SyncLock
      Return AllGroupTriggers.ToArray

    Catch ex As Exception

    End Try
    ' Nothing is returned only after an exception. Every other path returns an array, which may be
    ' empty.
    Return Nothing
  End Function
  ''' <summary>
  ''' Clears all of the triggers.
  ''' </summary>
  ''' <remarks>Invoked when a new event is being created, or actions are not necessary.</remarks>
  Public Sub ClearAll()
    If TrigGroups Is Nothing Then Exit Sub
    SyncLock TrigGroups.SyncRoot
      ' This only empties the groups. Unlike RemoveAt, it does not call RemoveTrigRef and does not
      ' rebuild voice commands.
      TrigGroups.Clear()
    End SyncLock

  End Sub

End Class
End Namespace
