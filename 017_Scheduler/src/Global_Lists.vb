Imports System.Text
Imports HomeSeer.PluginSdk
Imports Scheduler.Classes
Module Global_Lists
    Friend EnergyList_Sync As SortedList
    Friend EnergyList As SortedList
    Private UserListSync As New SortedList
    ''' <summary>
    ''' The wrapper locks only calls made through it. The list behind it is private, so all access
    ''' goes through UserList.
    ''' </summary>
    Public UserList As SortedList = SortedList.Synchronized(UserListSync)
    Public DeviceListSync As New SortedList
    ''' <summary>
    ''' Code that uses DeviceListSync directly skips the lock that DeviceListSL takes.
    ''' </summary>
    Public DeviceListSL As SortedList = SortedList.Synchronized(DeviceListSync)
    Public gInHomeSeer As New List(Of String)
    ''' <summary>
    ''' The Z-Wave scenes (clsZWScene) by scene name.
    ''' </summary>
    Public ZWaveScenesSL As SortedList = SortedList.Synchronized(New SortedList)
    ''' <summary>
    ''' The device types (DeviceType, 1-based) that the older device pages offer.
    ''' </summary>
    Public DeviceTypes As New Collection

    ''' <summary>
    ''' The events keyed "K" &amp; evRef, as the older callers read the event list: a snapshot of
    ''' EventManager (the event store) taken at each read.
    ''' </summary>
    Public ReadOnly Property EventListSL As SortedList
        Get
            Dim l As New SortedList
            If EventManager IsNot Nothing Then
                For Each ev As EventClass In EventManager.GetEvents("All Groups", "All Types")
                    If ev IsNot Nothing Then l("K" & ev.evRef.ToString) = ev
                Next
            End If
            Return SortedList.Synchronized(l)
        End Get
    End Property
#Region "EventList_Code"

    ''' <summary>
    ''' copy all properties from src event to des event
    ''' used when copying an event
    ''' Fix JUI IDs when copying events
    ''' </summary>
    ''' <param name="des"></param>
    ''' <param name="src"></param>
    ''' <remarks>Goes through all the actions & triggers of an event, and fixes plugin object's copy of ID property as necessary.</remarks>
    Public Sub CopyEventClass(ByRef des As EventClass, ByRef src As EventClass)
        ' A Nothing src, or an empty serialized form, leaves des as it was.
        If src Is Nothing Then Return
        Dim de() As Byte = Nothing
        Try 'this is used to make a copy of something...caution
            SerializeObject(src, de)
            If de Is Nothing Then Exit Sub
            If de.Length < 1 Then Exit Sub
            ' des is replaced before deserialising, so a failure there leaves the caller with a
            ' new, partly filled event.
            des = New EventClass
            DeSerializeObject(de, des)
            ' The copy gets its own ref, a name suffix and no last trigger time, so it shares none
            ' of these with the source.
            des.evRef = EventManager.GenEvRef
            des.Name += " - Copy"
            des.Last_Trigger_Time = Nothing
            If des Is Nothing Then Return
            If des.Actions IsNot Nothing AndAlso des.Actions.Count > 0 Then
                Dim oldUID As Integer = -1 'this will be unset at first
                For Each act In des.Actions.GetAll
                    act.evRef = des.evRef
                    If act.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then
                        Dim plugAction As EvACT_PLUGIN = DirectCast(act, EvACT_PLUGIN)
                        oldUID = plugAction.mvarAI.UID
                        plugAction.mvarAI.UID = EventManager.GenActRef 'reassign UID, which since we just copied the object, is the UID of the action which was copied.
                        If (plugAction.IsJUIPlugin) Then
                            Try
                                Dim tmpData As String = Encoding.UTF8.GetString(plugAction.mvarAI.DataIn)
                                ' JUI plugin data holds "evRef-UID" text, and every occurrence is
                                ' rewritten to the new pair. Example: source event 12 with action
                                ' UID 40, copied as event 57 with new UID 88, turns each "12-40"
                                ' into "57-88".
                                tmpData = tmpData.Replace(String.Format("{0}-{1}", src.evRef, oldUID), String.Format("{0}-{1}", des.evRef, plugAction.mvarAI.UID))
                                plugAction.mvarAI.DataIn = Encoding.UTF8.GetBytes(tmpData)
                            Catch ex As Exception
                                ' A failed rewrite is only logged. The action keeps its new UID
                                ' but its data still names the old pair.
                                WriteMon(Logging.ELogType.Warning, "Event Copy", String.Format("Source Event:{0} Error while attempting to fix JUI IDs while copying event actions - {1}", src.evRef, ex.Message))
                            End Try
                        End If
                    End If
                Next
            End If
            If des.Triggers IsNot Nothing AndAlso des.Triggers.Count > 0 Then
                Dim oldUID As Integer = -1
                For Each trig In des.Triggers.GetAll
                    trig.evRef = des.evRef
                    If trig.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
                        Dim plugtrig As EvTrig_PLUGIN = DirectCast(trig, EvTrig_PLUGIN)
                        oldUID = plugtrig.mvarTI.UID
                        plugtrig.mvarTI.UID = EventManager.GenTrigRef
                        If (plugtrig.IsJUIPlugin) Then
                            Try
                                Dim tmpData As String = Encoding.UTF8.GetString(plugtrig.mvarTI.DataIn)
                                tmpData = tmpData.Replace(String.Format("{0}-{1}", src.evRef, oldUID), String.Format("{0}-{1}", des.evRef, plugtrig.mvarTI.UID))
                                plugtrig.mvarTI.DataIn = Encoding.UTF8.GetBytes(tmpData)
                            Catch ex As Exception
                                WriteMon(Logging.ELogType.Warning, "Event Copy", String.Format("Source Event:{0} Error while attempting to fix JUI IDs while copying event triggers - {1}", src.evRef, ex.Message))
                            End Try
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            WriteMon("Warning", "Error in CopyEventClass: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

#End Region

#Region "DeviceList_Code"

    ''' <summary>
    ''' copy all properties from src device group to des device
    ''' </summary>
    ''' <param name="des"></param>
    ''' <param name="src"></param>
    ''' <remarks></remarks>
    Public Sub CopyDeviceClass(ByRef des As DeviceClass, ByRef src As DeviceClass)
        Dim de() As Byte = Nothing

        ' Unlike CopyEventClass, no ref or UID is reassigned, so the copy carries the source's
        ' identifiers. A Nothing src leaves des unchanged.
        If src IsNot Nothing Then

            Try 'this is used to make a copy of something...caution
                SerializeObject(src, de)
                If de Is Nothing Then Exit Sub
                If de.Length < 1 Then Exit Sub
                ' des is replaced before deserialising, so a failure leaves a new, partly filled
                ' device.
                des = New DeviceClass
                DeSerializeObject(de, des)
            Catch ex As Exception
                WriteMon("Warning", "Error in CopyDeviceClass: " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
        End If
    End Sub

#End Region

End Module
