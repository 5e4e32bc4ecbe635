' Stores and loads scheduler events and counters in an SQLite database. Each row holds a few plain
' columns beside a serialized copy of the whole object in object_data and an object_version stamp.
' Writes serialize the object, bind the bytes as the @ByteArray parameter and place the other
' values directly in the SQL text, inside a transaction. Reads walk a data reader, check each
' row's object_version against the current class version and deserialize object_data. Events whose
' version differs, or whose plugin triggers still hold a colon-joined plugin name, are queued in
' colEventReSave, and events that fail to deserialize are recorded in BadEventsList.
Imports System.Text
Imports System.Data.SQLite
Imports Scheduler.Classes


Namespace AlvoTra
Partial Friend Class AlvoTrabaseOld

#Region "Event table items"

    ''' <summary>
    ''' Adds a new Event record
    ''' </summary>
    ''' <param name="ev">The Event to add</param>
    ''' <returns>True on success, False on Error</returns>
    ''' <remarks></remarks>
    Private Function EventAdd(ByRef ev As EventClass) As Boolean
        ' A null event is rejected before any connection is opened, so the caller gets False with
        ' nothing logged.
        If ev Is Nothing Then Return False
        fDEBUG_DATABASE("AddEvent(evRef=" & ev.evRef.ToString & ")")

        Dim dbCon As SQLiteConnection = Nothing
        Dim dbCom As SQLiteCommand = Nothing

        ' A Nothing connection ends the call before the Try block, so the Finally block only ever
        ' runs with a real connection in hand.
        dbCon = GetConnectionADODB(DBOpenMode.ReadWrite)
        If (dbCon Is Nothing) Then Return False
        Dim dBTrans As SQLiteTransaction = Nothing
        Try
            dbCom = dbCon.CreateCommand
            dBTrans = dbCon.BeginTransaction
            Dim dbpParameter As New SQLiteParameter("@ByteArray")
            Dim bSerialized() As Byte = Nothing
            ' If serialization fails, the method returns from inside the Try block. The Finally
            ' block then disposes the uncommitted transaction, which rolls it back, so nothing is
            ' inserted.
            If SerializeObject(ev, bSerialized) = False Then Return False
            dbpParameter.DbType = DbType.Binary
            dbpParameter.Value = bSerialized

            'Prepare command
            Dim sb As New StringBuilder
            sb.Append("INSERT INTO [Events] (")
            sb.Append("[evref],")
            sb.Append("[name],")
            sb.Append("[group],")
            sb.Append("[type],")
            sb.Append("[object_version],")
            sb.Append("[object_data]")
            sb.Append(") VALUES (")
            ' Only the serialized bytes travel as a parameter. evRef and Version are formatted
            ' with Database_Utils.P, and the text columns pass through DBTextQ straight into the
            ' statement text.
            sb.Append(ev.evRef.ToString(Database_Utils.P) & ",")
            sb.Append(DBTextQ(ev.Name) & ",")
            ' A missing group is written as DBTextQ of an empty string, and the type column gets
            ' the same treatment on the next line, so both columns are always given a value.
            If ev.EvGroup IsNot Nothing Then
                sb.Append(DBTextQ(ev.EvGroup.Group) & ",")
            Else
                sb.Append(DBTextQ("") & ",")
            End If
            If Not StringIsNullOrEmpty(ev.sType) Then sb.Append(DBTextQ(ev.sType) & ",") Else sb.Append(DBTextQ("") & ",")
            sb.Append(ev.Version.ToString(Database_Utils.P) & ",")
            sb.Append("@ByteArray")
            sb.Append(");")

            'Execute it
            dbCom.CommandText = sb.ToString
            dbCom.Parameters.Add(dbpParameter)
            dbCom.ExecuteNonQuery()
            ' Commit is the only step that makes the row permanent. Any exception jumps past it,
            ' and the Finally disposal discards the open transaction.
            dBTrans.Commit()
            Return True

        Catch SQLexception As SQLiteException
            ' Failures are reported through WriteMon and turned into False, so callers never see
            ' the exception itself.
            WriteMon("Error", "SQL Exception adding event record to the database: " & SQLexception.Message & ", Code=" & SQLexception.ErrorCode.ToString & ", Link=" & SQLexception.HelpLink)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Exception adding event record to the database: " & ex.Message)
            Return False
        Finally
            If dBTrans IsNot Nothing Then dBTrans.Dispose()
            dbCom.Dispose()
            dbCon.Close()
            dbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Updates an Event record
    ''' </summary>
    ''' <param name="ev">The Event to update</param>
    ''' <returns>True on success, False on Error</returns>
    ''' <remarks></remarks>
    Private Function EventUpdate(ByRef ev As EventClass) As Boolean
        If ev Is Nothing Then Return False
        fDEBUG_DATABASE("EventUpdate(evRef=" & ev.evRef.ToString & ")")

        Dim dbCon As SQLiteConnection = Nothing
        Dim dbCom As SQLiteCommand = Nothing

        dbCon = GetConnectionADODB(DBOpenMode.ReadWrite)
        If (dbCon Is Nothing) Then Return False
        Dim dBTrans As SQLiteTransaction = Nothing
        Try
            dbCom = dbCon.CreateCommand
            dBTrans = dbCon.BeginTransaction
            Dim dbpParameter As New SQLiteParameter("@ByteArray")
            Dim bSerialized() As Byte = Nothing
            ' Unlike EventAdd, a serialization failure here also writes a warning naming the event
            ' before returning False.
            If SerializeObject(ev, bSerialized) = False Then
                WriteMon("Warning", "Unable to save the event " & ev.Name & " due to an error.")
                Return False
            End If
            dbpParameter.DbType = DbType.Binary
            dbpParameter.Value = bSerialized

            'Prepare command
            Dim sb As New StringBuilder
            ' evref is set to its own value and also used in the WHERE clause, so the row is
            ' matched and kept by its key. If no row has that evref, the statement changes nothing
            ' and the method still returns True, because the affected-row count is not read.
            sb.Append("UPDATE [Events] SET ")
            sb.Append("[evref]=")
            sb.Append(ev.evRef.ToString(Database_Utils.P) & ",")
            sb.Append("[name]=")
            sb.Append(DBTextQ(ev.Name) & ",")
            sb.Append("[group]=")
            If ev.EvGroup IsNot Nothing Then
                sb.Append(DBTextQ(ev.EvGroup.Group) & ",")
            Else
                sb.Append(DBTextQ("") & ",")
            End If
            sb.Append("[type]=")
            If Not StringIsNullOrEmpty(ev.sType) Then sb.Append(DBTextQ(ev.sType) & ",") Else sb.Append(DBTextQ("") & ",")
            sb.Append("[object_version]=")
            sb.Append(ev.Version.ToString(Database_Utils.P) & ",")
            sb.Append("[object_data]=@ByteArray")
            sb.Append(" WHERE [evref]=" & ev.evRef.ToString(Database_Utils.P))
            sb.Append(";")

            'Execute it
            dbCom.CommandText = sb.ToString
            dbCom.Parameters.Add(dbpParameter)
            dbCom.ExecuteNonQuery()
            dBTrans.Commit()
            Return True

        Catch SQLexception As SQLiteException
            WriteMon("Error", "SQL Exception updating event record in the database: " & SQLexception.Message & ", Code=" & SQLexception.ErrorCode.ToString & ", Link=" & SQLexception.HelpLink)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Exception updating event record in the database: " & ex.Message)
            Return False
        Finally
            If dBTrans IsNot Nothing Then dBTrans.Dispose()
            dbCom.Dispose()
            dbCon.Close()
            dbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Retrieves a list of all Event records
    ''' </summary>
    ''' <returns>A list (Generic) of all Events</returns>
    ''' <remarks></remarks>
    Private Function GetEvents() As List(Of EventClass)
        ' Debug logging only runs when the dbTrig bit is set in gDebug.
        If (gDebug And DebugFlags.dbTrig) = DebugFlags.dbTrig Then WriteDebugLog("GetEvents", DebugFlags.dbTrig)

        Dim EV As EventClass = Nothing
        Dim EventList As New List(Of EventClass)

        Dim dbCon As SQLiteConnection = Nothing
        Dim dbCom As SQLiteCommand = Nothing
        Dim dbRet As SQLiteDataReader = Nothing

        ' A failed connection returns Nothing, the same value an empty table produces.
        dbCon = GetConnectionADODB(DBOpenMode.Read)
        If (dbCon Is Nothing) Then Return Nothing


        Try
            dbCom = dbCon.CreateCommand
            dbCom.CommandText = "select * from Events"
            dbRet = dbCom.ExecuteReader
            ' An empty table returns Nothing rather than an empty list, so callers must test for
            ' Nothing. Rows that SQLReader_Event cannot decode are logged and skipped, so the list
            ' can hold fewer events than the table has rows.
            If dbRet.HasRows Then
                While dbRet.Read
                    'Build A Event
                    If SQLReader_Event(EV, dbRet) Then
                        If EV IsNot Nothing Then EventList.Add(EV)
                    Else
                        Try
                            ' The log call has its own Try so that an error while building the
                            ' message cannot break out of the read loop.
                            fDEBUG_DATABASE("Error reading EVENTS row at depth " & dbRet.Depth.ToString)
                        Catch ex As Exception

                        End Try

                    End If
                End While

                dbRet.Close()
                Return EventList
            Else
                dbRet.Close()
                Return Nothing 'No records.
            End If

        Catch ex As Exception
            fDEBUG_DATABASE("Exception in GetEvents: " & ex.Message)
            ' When SQLite reports a malformed disk image, the events already read are returned
            ' instead of Nothing, so a partly damaged file still yields the rows read before the
            ' failure. Any other exception returns Nothing.
            If ex.Message.ToLower.Contains("database disk image is malformed") Then
                Return EventList
            Else
                Return Nothing
            End If

        Finally
            dbCom.Dispose()
            dbCon.Close()
            dbCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Retrieves an EventRecord
    ''' </summary>
    ''' <param name="evRef">The evRef of the event to retrieve</param>
    ''' <returns>The Found Event, or nothing on error</returns>
    ''' <remarks></remarks>
    Private Function GetEvent(ByVal evRef As Integer) As EventClass
        If (gDebug And DebugFlags.dbTrig) = DebugFlags.dbTrig Then WriteDebugLog("GetEvent, evRef=" & evRef.ToString, DebugFlags.dbTrig)

        Dim ev As EventClass = Nothing
        Dim dbCon As SQLiteConnection = Nothing
        Dim dbCom As SQLiteCommand = Nothing
        Dim dbRet As SQLiteDataReader = Nothing

        dbCon = GetConnectionADODB(DBOpenMode.Read)
        If (dbCon Is Nothing) Then Return Nothing


        Try
            dbCom = dbCon.CreateCommand
            ' With LIMIT 1 the loop sees at most one row. If that row fails to decode or decodes
            ' to Nothing, the loop ends and the method returns Nothing, the same as when no row
            ' matches.
            dbCom.CommandText = "SELECT * from Events WHERE evref=" & evRef.ToString(Database_Utils.P) & " LIMIT 1"
            dbRet = dbCom.ExecuteReader
            If dbRet.HasRows Then
                While dbRet.Read
                    'Build A Event
                    If SQLReader_Event(ev, dbRet) Then
                        If ev Is Nothing Then Continue While
                        Return ev
                    Else
                        fDEBUG_DATABASE("Error reading EVENT from database, evRef=" & evRef.ToString)
                    End If
                End While

                dbRet.Close()
                Return Nothing
            Else
                dbRet.Close()
                Return Nothing 'No records.
            End If

        Catch ex As Exception
            fDEBUG_DATABASE("Exception in GetEvent, evRef=" & evRef.ToString & ": " & ex.Message)
            Return Nothing
        Finally
            dbCom.Dispose()
            dbCon.Close()
            dbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the Events db row into the passed Event.
    ''' NOTE: Does *not* Dispose of or Close the dbrow provided. (caller must handle this)
    ''' </summary>
    ''' <param name="evRet"></param>
    ''' <param name="SQLreader"></param>
    ''' <returns>True/False indicating success</returns>
    ''' <remarks></remarks>
    Private Function SQLReader_Event(ByRef evRet As EventClass, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader) As Boolean
        ' The row is scanned three times by column name, so the column order in the table does not
        ' matter. The first pass fills evTemp from the plain columns, the second reads
        ' object_version, and the third deserializes object_data into evRet. evTemp only supplies
        ' text for log messages and the key for BadEventsList; the returned event comes entirely
        ' from deserialization. If the row has no object_data column, evRet stays a freshly
        ' constructed event and the method still returns True.
        Try
            Dim oVersion As Double
            Dim evTemp As New EventClass
            Dim ByteArray As Byte() = Nothing
            Dim evname As String

            '########################################################################
            'Pull the BASIC items from the record
            '########################################################################
            evTemp = New EventClass

            For i As Integer = 0 To SQLreader.FieldCount - 1
                Select Case SQLreader.GetName(i).ToLower
                    Case "evref"
                        ReadDB(evTemp.evRef, SQLreader, i)
                    Case "name"
                        ReadDB(evTemp.Name, SQLreader, i)
                    Case "type"
                        ReadDB(evTemp.sType, SQLreader, i)
                    Case Else
                        'Unused Case
                End Select
            Next

            For i As Integer = 0 To SQLreader.FieldCount - 1
                Select Case SQLreader.GetName(i).ToLower
                    Case "object_version"
                        Try
                            ' The label used in the version warning falls back to "(Unknown)" when
                            ' evTemp has no group or building the label throws.
                            If evTemp.EvGroup IsNot Nothing Then
                                evname = evTemp.EvGroup.Group & " " & evTemp.sType & " " & evTemp.Name
                            Else
                                evname = "(Unknown)"
                            End If
                        Catch ex As Exception
                            evname = "(Unknown)"
                        End Try
                        ReadDB(oVersion, SQLreader, i)
                        ' A stored version that differs from a new EventClass's Version is only
                        ' warned about, and loading continues. The later check against the
                        ' deserialized object's Version decides whether the event is queued for
                        ' re-saving.
                        If (oVersion <> evTemp.Version) Then
                            fDEBUG_DATABASE("There is an Event with an unsupported version in the database - it MAY NOT be loaded! Event: " & evname)
                            WriteMon("Error", "There is an Event with an unsupported version in the database - it MAY NOT be loaded! Event: " & evname, "#FF0000", 0, "SQLReader_Event", 0, True)
                        End If
                        Exit For 'Second loop..
                    Case Else
                        'Unused Case
                End Select
            Next

            evRet = New EventClass

            For i As Integer = 0 To SQLreader.FieldCount - 1
                Select Case SQLreader.GetName(i).ToLower
                    Case "object_data"
                        ReadDB(ByteArray, SQLreader, i)
                        ' A null or zero-length blob means the event cannot be rebuilt, so evRet
                        ' becomes Nothing and False tells the caller to skip the row.
                        If ByteArray Is Nothing Then
                            evRet = Nothing
                            Return False
                        ElseIf ByteArray.Length < 1 Then
                            evRet = Nothing
                            Return False
                        Else
                            Try
                                If DeSerializeObject(ByteArray, evRet) = False Then
                                    WriteMon("Warning", "Could not load event " & evTemp.Name & " due to an error.")
                                    Try
                                        ' evRef is used as both key and value. Any error from this
                                        ' Add is swallowed, so recording the bad event never stops
                                        ' the method from returning False normally.
                                        BadEventsList.Add(evTemp.evRef, evTemp.evRef)
                                    Catch
                                    End Try
                                    Return False
                                End If
                            Catch ex As Exception
                                fDEBUG_DATABASE("Exception deserializing Event from the database: " & ex.Message)
                                WriteMon("Error", "Exception deserializing Event from the database: " & ex.Message & "->" & ex.StackTrace)
                                evRet = Nothing
                                Return False
                            End Try
                            Exit For
                        End If
                    Case Else
                        'Unused Case
                End Select
            Next

            'Try a quicky re-save...
            Dim trigs As List(Of EvTrig_BASE) = Nothing
            Dim tp As EvTrig_PLUGIN = Nothing
            Dim BadTrig As Boolean = False

            ' Plugin triggers whose mvarPlugName contains a colon are split by MidString into
            ' mvarPIName and mvarPIInstance, both trimmed. BadTrig is set before the split is
            ' attempted, so the event is queued for re-saving even if the split throws.
            If evRet IsNot Nothing Then
                BadTrig = False
                If evRet.Triggers IsNot Nothing Then
                    trigs = evRet.Triggers.GetAllOf(TRIGGER_TYPE.TYPE_PLUGIN)
                    If trigs IsNot Nothing Then
                        If trigs.Count > 0 Then
                            For Each tg As EvTrig_BASE In trigs
                                If tg IsNot Nothing Then

                                    Try
                                        ' A trigger that cannot be cast to EvTrig_PLUGIN leaves tp
                                        ' as Nothing and is passed over rather than failing the
                                        ' whole read.
                                        tp = DirectCast(tg, EvTrig_PLUGIN)
                                    Catch ex As Exception
                                        tp = Nothing
                                    End Try
                                    If tp IsNot Nothing Then
                                        If tp.mvarPlugName IsNot Nothing Then
                                            If tp.mvarPlugName.Contains(":") Then
                                                Try
                                                    BadTrig = True
                                                    tp.mvarPIName = MidString(tp.mvarPlugName, 1, ":").Trim
                                                    tp.mvarPIInstance = MidString(tp.mvarPlugName, 2, ":").Trim
                                                Catch ex As Exception

                                                End Try


                                            End If

                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
                If BadTrig Then
                    Try

                        ' colEventReSave is created on first use, so it stays Nothing until some
                        ' event needs re-saving.
                        If colEventReSave Is Nothing Then colEventReSave = New List(Of EventClass)
                        colEventReSave.Add(evRet)
                    Catch
                    End Try
                End If
            End If

            ' The stored column value is compared with the deserialized object's Version, and any
            ' difference queues the event for re-saving. An event that also had split plugin
            ' triggers can appear in colEventReSave twice.
            If oVersion <> evRet.Version Then
                'Looks like we need to re-save this puppy with a newer version...
                Try

                    If colEventReSave Is Nothing Then colEventReSave = New List(Of EventClass)
                    colEventReSave.Add(evRet)
                Catch
                End Try
            End If

            Return True
        Catch ex As Exception
            ' Any other failure while reading the row sets evRet to Nothing and returns False,
            ' which GetEvents and GetEvent treat as an unreadable row.
            fDEBUG_DATABASE("Exception in SQLReader for Event Record: " & ex.Message)
            evRet = Nothing
            Return False
        End Try
    End Function


#End Region

#Region "Counter table functions"


    ''' <summary>
    ''' Inserts or Updates a Counter
    ''' </summary>
    ''' <param name="COUNTER">The Counter structure to Add or Update</param>
    ''' <returns>True on Success, False on Error</returns>
    ''' <remarks></remarks>
    Private Function CounterAddUpdate(ByRef COUNTER As clsCOUNTER) As Boolean
        ' The counter name is the key used to look up an existing row, so a null counter or an
        ' empty name returns False without touching the database.
        If COUNTER Is Nothing Then Return False
        If StringIsNullOrEmpty(COUNTER.CounterName) = True Then Return False
        fDEBUG_DATABASE("CounterAddUpdate(Counter=" & COUNTER.CounterName & ")")

        Dim Exists As enumExistsDB  'IF a Counter per the Counter.CounterName exists

        Try
            ' The CounterExistsInDB result picks the path: No goes to CounterAdd and Yes goes to
            ' CounterUpdate. Anything else, including an exception mapped to Error_Occurred here,
            ' returns False, so a failed lookup never falls through to an insert.
            Exists = CounterExistsInDB(COUNTER.CounterName) 'Does a Counter already exist?

        Catch
            Exists = enumExistsDB.Error_Occurred
        End Try

        If Exists = enumExistsDB.No Then
            'Counter Does Not Exist, ADD A NEW ONE
            fDEBUG_DATABASE("CounterAddUpdate(Counter=" & COUNTER.CounterName & ") CALLING ADD")
            Return CounterAdd(COUNTER)
        ElseIf Exists = enumExistsDB.Yes Then
            'Counter Exists, Update It
            fDEBUG_DATABASE("CounterAddUpdate(Counter=" & COUNTER.CounterName & ") CALLING UPDATE")
            Return CounterUpdate(COUNTER)
        Else
            fDEBUG_DATABASE("CounterAddUpdate(Counter=" & COUNTER.CounterName & ") ERROR GETTING COUNTER IN THE DATABASE")
            Return False 'Error
        End If
    End Function

    ''' <summary>
    ''' Loads every row of the Counters table into an array. It returns Nothing when there is no
    ''' connection, the table is empty or an exception escapes. Otherwise it returns an array, which
    ''' is empty when every row was skipped.
    ''' </summary>
    Private Function GetAllCounters() As clsCOUNTER()
        fDEBUG_DATABASE("GetAllCounters called.")
        Dim dbCon As SQLiteConnection = Nothing
        Dim dbCom As SQLiteCommand = Nothing
        Dim dbRet As SQLiteDataReader = Nothing
        Dim oversion As Double

        dbCon = GetConnectionADODB(DBOpenMode.Read)
        If (dbCon Is Nothing) Then Return Nothing


        Try
            Dim CT As clsCOUNTER
            ' CTemp exists only to supply the current counter Version for the comparison below.
            Dim CTemp As New clsCOUNTER("Unnamed DB Test")
            Dim CList As New List(Of clsCOUNTER)
            Dim s As String
            Dim byteArray As Byte() = Nothing
            dbCom = dbCon.CreateCommand
            dbCom.CommandText = "select * from Counters"
            dbRet = dbCom.ExecuteReader
            If dbRet.HasRows Then
                While dbRet.Read
                    s = ""

                    'First, detect the correct version
                    For i As Integer = 0 To dbRet.FieldCount - 1
                        Select Case dbRet.GetName(i).ToLower
                            Case "countername"
                                'CounterKey
                                ReadDB(s, dbRet, i)
                            Case "object_version"
                                ReadDB(oversion, dbRet, i)
                                If (oversion <> CTemp.Version) Then
                                    If StringIsNullOrEmpty(s) Then s = "(Unknown)"
                                    fDEBUG_DATABASE("There is a counter with an unsupported version in the database - it will NOT be loaded! TimerName: " & s)
                                    WriteMon("Error", "There is a counter with an unsupported version in the database - it will NOT be loaded! TimerName: " & s, "#FF0000", 0, "GetCounterTriggers", 0, True)
                                    GoTo Continue_Next_Record
                                End If
                            Case Else
                                'Unused Case
                        End Select
                    Next

                    ' A row without a usable name is skipped, because the name is what clsCOUNTER
                    ' is constructed with and what CounterAddUpdate keys on.
                    If StringIsNullOrEmpty(s) Then
                        fDEBUG_DATABASE("A counter was read from the database that does not have a name - it cannot be used.")
                        WriteMon("Error", "A counter was read from the database that does not have a name - it cannot be used.", "#FF0000", 0, "GetCounterTriggers", 0, True)
                        GoTo Continue_Next_Record
                    End If

                    ' CT starts as a counter holding only the trimmed name and is then filled from
                    ' object_data by DeSerializeObject. If the row has no object_data column, this
                    ' name-only counter is added as it is.
                    CT = New clsCOUNTER(s.Trim)
                    For i As Integer = 0 To dbRet.FieldCount - 1
                        Select Case dbRet.GetName(i).ToLower
                            Case "object_data"
                                ReadDB(byteArray, dbRet, i)
                                If byteArray Is Nothing Then
                                    GoTo Continue_Next_Record
                                ElseIf byteArray.Length < 1 Then
                                    GoTo Continue_Next_Record
                                Else
                                    Try
                                        If DeSerializeObject(byteArray, CT) = False Then
                                            WriteMon("Warning", "Unable to counter from event, name: " & s)
                                            CT = Nothing
                                            GoTo Continue_Next_Record
                                        End If
                                    Catch ex As Exception
                                        fDEBUG_DATABASE("Exception deserializing Counter from the database: " & ex.Message)
                                        WriteMon("Error", "Exception deserializing Counter from the database: " & ex.Message)
                                        CT = Nothing
                                    End Try
                                End If
                            Case Else
                                'Unused Case
                        End Select
                    Next

                    If CT IsNot Nothing Then

                        ' A counter is kept only if it still has a non-empty name after
                        ' deserialization.
                        If Not (StringIsNullOrEmpty(CT.CounterName)) Then
                            CList.Add(CT)
                        End If

                    End If

' Every skip path jumps here, at the end of the While body, so the loop moves on to the next row
' without adding anything.
Continue_Next_Record:
                End While
                dbRet.Close()

                Return CList.ToArray
            Else
                dbRet.Close()
                Return Nothing 'No records.
            End If

        Catch ex As Exception
            fDEBUG_DATABASE("Exception in GetAllCounters: " & ex.Message)
            Return Nothing
        Finally
            dbCom.Dispose()
            dbCon.Close()
            dbCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Saves an array of counters in to the database
    ''' </summary>
    ''' <param name="CT"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SaveCounters(ByRef CT As clsCOUNTER()) As Boolean
        ' Nothing returns False, while an empty array returns True because there is nothing to
        ' save.
        If CT Is Nothing Then Return False
        If CT.Count < 1 Then Return True

        Dim AllOK As Boolean = True
        Try
            ' Each non-null counter is written separately through CounterAddUpdate. A failure is
            ' logged and noted in AllOK but does not stop the loop, so the result is True only if
            ' every non-null counter was saved. For example, with three counters where the second
            ' fails, the first and third are still saved and False is returned.
            For Each C As clsCOUNTER In CT
                If C Is Nothing Then Continue For
                If CounterAddUpdate(C) = False Then
                    AllOK = False
                    fDEBUG_DATABASE("Updating Counter " & C.CounterName & " in the database FAILED.")
                    WriteMon("Database", "ERROR, Counter " & C.CounterName & " failed to be updated or added to the database.")
                End If
            Next
            Return AllOK

        Catch ex As Exception
            fDEBUG_DATABASE("Exception in SaveCounters: " & ex.Message)
            WriteMon("Database", "ERROR, Exception in SaveCounters: " & ex.Message)
            Return False
        End Try
    End Function

#End Region

End Class
End Namespace
