' Stores counters and timers in the SQLite tables Counters and Timers, and reads timers and
' categories back. Each record keeps a trimmed display name, an upper-cased copy used as the
' lookup key, the object's Version, and the whole object serialized to a byte array. SaveTimers
' sends each timer through TimerAddUpdate, which checks TimerExistsInDB and then calls TimerAdd or
' TimerUpdate. GetAllTimers loads a timer only when its stored version equals the current clsTIMER
' version. Every method opens its own connection through GetConnectionADODB and closes it before
' returning, so no connection is shared between calls.
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports System.Data.SQLite
Imports System.Threading

Namespace AlvoTra
Partial Friend Class AlvoTrabaseOld

    ''' <summary>
    ''' Adds a Counter to the database.
    ''' </summary>
    Private Function CounterAdd(ByRef Counter As clsCOUNTER) As Boolean

        ' A Nothing counter is refused before any connection is opened. A counter whose
        ' CounterName is Nothing fails later, at the Trim calls inside the Try, and that also
        ' returns False.
        If (Counter Is Nothing) Then Return False

        fDEBUG_DATABASE("CounterAdd(Counter=" & Counter.CounterName & ")")

        Dim dbconADODB As SQLite.SQLiteConnection = Nothing
        Dim cmdADODB As SQLite.SQLiteCommand = Nothing

        ' ReadWrite mode is needed for the INSERT. A Nothing connection means the database could
        ' not be opened, and nothing is written.
        dbconADODB = GetConnectionADODB(DBOpenMode.ReadWrite, "")

        If dbconADODB Is Nothing Then Return False

        Dim transADODB As SQLite.SQLiteTransaction = Nothing

        Try
            cmdADODB = dbconADODB.CreateCommand()

            ' The insert runs inside a transaction, so the row becomes visible only at Commit. An
            ' exception, or an early return before Commit, leaves the transaction uncommitted when
            ' it is disposed in Finally.
            transADODB = dbconADODB.BeginTransaction()

            Dim parmByteArray As SQLiteParameter = New SQLiteParameter("@ByteArray")
            Dim myByteArray() As Byte = Nothing

            ' If serialization fails, this returns before any SQL runs. Finally still disposes the
            ' open transaction, so no row is added.
            If (Not SerializeObject(Counter, myByteArray)) Then Return False

            parmByteArray.DbType = DbType.Binary
            parmByteArray.Value = myByteArray

            Dim sSQL As New Text.StringBuilder

            sSQL.Append("INSERT INTO [Counters] (")
            sSQL.Append("[CounterNameUCASE],")
            sSQL.Append("[CounterName],")
            sSQL.Append("[object_version],")
            sSQL.Append("[object_data]")
            sSQL.Append(") VALUES (")

            sSQL.Append("@NameUCASE,")
            sSQL.Append("@Name,")
            ' The version is written into the SQL text as a literal formatted with P. The names
            ' and the data go in as parameters. GetAllTimers compares this stored value with the
            ' current class Version when it loads timers.
            sSQL.Append(Counter.Version.ToString(P) & ",")

            sSQL.Append("@ByteArray")
            sSQL.Append(");")

            cmdADODB.CommandText = sSQL.ToString

            cmdADODB.Parameters.Add(parmByteArray)
            ' The UCASE column holds the trimmed, upper-cased name. This makes it a
            ' case-insensitive key: "Front Door " is stored as "FRONT DOOR", with the display name
            ' "Front Door".
            cmdADODB.Parameters.AddWithValue("@NameUCASE", Counter.CounterName.Trim.ToUpper)
            cmdADODB.Parameters.AddWithValue("@Name", Counter.CounterName.Trim)

            'Execute the insert.
            cmdADODB.ExecuteNonQuery()

            'Finish the transaction.
            transADODB.Commit()

            Return True

        Catch sqlx As SQLiteException
            ' SQLite errors, such as a constraint failure on the insert, are logged with their
            ' error code and reported as False. They are not rethrown.
            WriteMon("Error", "SQL Exception adding counter record to the database: " & sqlx.Message & ", Code=" & sqlx.ErrorCode.ToString() & ", Link=" & sqlx.HelpLink, "", 0, "HomeSeer", 0, True)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Exception adding counter record to the database: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        Finally
            If transADODB IsNot Nothing Then transADODB.Dispose()
            cmdADODB.Dispose()
            dbconADODB.Close()
            dbconADODB.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Updates the properties of a Counter in the database
    ''' </summary>
    ''' <param name="Counter">Counter properties to update</param>
    ''' <returns>True if successful, False otherwise</returns>
    Private Function CounterUpdate(ByRef Counter As clsCOUNTER) As Boolean

        If (Counter Is Nothing) Then Return False
        ' An update needs a non-empty name, because the name is the only thing that selects the
        ' row to change.
        If StringIsNullOrEmpty(Counter.CounterName) Then Return False

        fDEBUG_DATABASE("CounterUpdate(Counter=" & Counter.CounterName & ")")

        Dim dbconADODB As SQLite.SQLiteConnection = Nothing
        Dim cmdADODB As SQLite.SQLiteCommand = Nothing

        dbconADODB = GetConnectionADODB(DBOpenMode.ReadWrite, "")

        If dbconADODB Is Nothing Then Return False

        Dim transADODB As SQLite.SQLiteTransaction = Nothing

        Try
            cmdADODB = dbconADODB.CreateCommand()

            transADODB = dbconADODB.BeginTransaction()

            Dim parmByteArray As SQLiteParameter = New SQLiteParameter("@ByteArray")
            Dim myByteArray() As Byte = Nothing

            If (Not SerializeObject(Counter, myByteArray)) Then Return False

            parmByteArray.DbType = DbType.Binary
            parmByteArray.Value = myByteArray

            Dim sSQL As New Text.StringBuilder

            ' The WHERE clause matches on the upper-cased name, so the update also replaces the
            ' stored display name. Renaming "kitchen" to "Kitchen" rewrites the same row. The
            ' affected-row count is not read, so True means the statement ran, whether or not a
            ' row matched.
            sSQL.Append("UPDATE [Counters] SET ")
            sSQL.Append("[CounterNameUCASE]=")
            sSQL.Append("@NameUCASE,")
            sSQL.Append("[CounterName]=")
            sSQL.Append("@Name,")
            sSQL.Append("[object_version]=")
            sSQL.Append(Counter.Version.ToString(P) & ",")

            sSQL.Append("[object_data]=@ByteArray")
            sSQL.Append(" WHERE [CounterNameUCASE]=" & "@NameUCASE")
            sSQL.Append(";")

            cmdADODB.CommandText = sSQL.ToString

            cmdADODB.Parameters.Add(parmByteArray)
            cmdADODB.Parameters.AddWithValue("@NameUCASE", Counter.CounterName.Trim.ToUpper)
            cmdADODB.Parameters.AddWithValue("@Name", Counter.CounterName.Trim)

            'Execute the update.
            cmdADODB.ExecuteNonQuery()

            'Finish the transaction.
            transADODB.Commit()

            ' Commit has succeeded at this point, so the new version and serialized data are saved
            ' together in one step.
            Return True

        Catch sqlx As SQLiteException
            WriteMon("Error", "SQL Exception updating counter record in the database: " & sqlx.Message & ", Code=" & sqlx.ErrorCode.ToString() & ", Link=" & sqlx.HelpLink, "", 0, "HomeSeer", 0, True)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Exception updating counter record in the database: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        Finally
            If transADODB IsNot Nothing Then transADODB.Dispose()
            cmdADODB.Dispose()
            dbconADODB.Close()
            dbconADODB.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Retrieves an array of timers from the database.
    ''' </summary>
    ''' <returns>An array of timers.</returns>
    Private Function GetAllTimers() As clsTIMER()

        ' Opens the database read-only. Callers get Nothing when the connection fails, when the
        ' table has no rows, or when an exception occurs. They get an empty array when rows exist
        ' but none of them can be loaded.
        fDEBUG_DATABASE("GetAllTimers called.")

        Dim dbconADODB As SQLite.SQLiteConnection = Nothing
        Dim cmdADODB As SQLite.SQLiteCommand = Nothing
        Dim rADODB As SQLite.SQLiteDataReader = Nothing

        dbconADODB = GetConnectionADODB(DBOpenMode.Read, "")

        If dbconADODB Is Nothing Then Return Nothing

        Try

            'Create a default timer in order to compare versions with what is in the database.
            Dim DefaultTimer As New clsTIMER("Test at " & DateAndTime.Now.ToString)

            Dim rTMRList As New List(Of clsTIMER)

            Dim tmpTimer As clsTIMER

            Dim dbTimerObjectVersion As Double

            Dim sName As String

            Dim oData() As Byte = Nothing

            cmdADODB = dbconADODB.CreateCommand()

            cmdADODB.CommandText = "select * from Timers"

            rADODB = cmdADODB.ExecuteReader

            ' This branch and its Else decide between an array, possibly empty, and Nothing.
            If rADODB.HasRows Then

                While rADODB.Read()

                    sName = ""

                    'Loop through each column/field.  Make sure to ignore column names that we are
                    'not currently using, as if we find one, it can be a potential screw-up for us.
                    For i As Integer = 0 To rADODB.FieldCount - 1

                        ' Column names are lowercased before matching, so the column name's case
                        ' in the schema does not matter. sName is set only if the timername column
                        ' comes before object_version in the row.
                        Select Case rADODB.GetName(i).ToLower
                            Case "timername"
                                ReadDB(sName, rADODB, i)

                            Case "object_version"

                                ReadDB(dbTimerObjectVersion, rADODB, i)
                                ' The comparison of the two Double values is exact. A row saved by
                                ' a class with any other Version is skipped as a whole, through
                                ' Continue While, and loading goes on with the next row.
                                If (dbTimerObjectVersion = DefaultTimer.Version) Then
                                    Continue For
                                Else

                                    ' When the name column has not been read yet, or is empty, the
                                    ' log message uses this placeholder.
                                    If (StringIsNullOrEmpty(sName)) Then sName = "(Unknown)"

                                    fDEBUG_DATABASE("There is a timer with an unsupported version in the database - it will NOT be loaded! TimerName: " & sName)
                                    WriteMon("Error", "There is a timer with an unsupported version in the database - it will NOT be loaded! TimerName: " & sName, "#FF0000", 0, "GetTimerTriggers", 0, True)
                                    Continue While
                                End If

                            Case Else
                                Continue For
                        End Select
                    Next

                    ' A nameless row is skipped, like the other row problems, and timers already
                    ' read from earlier rows are kept.
                    If StringIsNullOrEmpty(sName) Then
                        fDEBUG_DATABASE("A timer was read from the database that does not have a name - it cannot be used.")
                        WriteMon("Error", "A timer was read from the database that does not have a name - it cannot be used.", "#FF0000", 0, "GetCounterTriggers", 0, True)
                        Continue While
                    End If

                    ' A fresh timer object is created for each row. It is passed to
                    ' DeSerializeObject together with the stored bytes.
                    tmpTimer = New clsTIMER(sName.Trim)

                    'Here, we are just looping through the columns to grab the object data.
                    For i As Integer = 0 To rADODB.FieldCount - 1

                        Select Case rADODB.GetName(i).ToLower
                            Case "object_data"
                                ReadDB(oData, rADODB, i)

                                ' A row with no data, or with zero bytes of data, is skipped
                                ' without a log entry.
                                If (oData Is Nothing OrElse oData.Length < 1) Then
                                    Continue While
                                Else
                                    'Deserialize the object.

                                    Try

                                        ' A deserialization that returns False is logged as a
                                        ' warning and the row is skipped. Any timers already
                                        ' collected stay in the list.
                                        If Not DeSerializeObject(oData, tmpTimer) Then
                                            WriteMon("Warning", "Unable to load timer, name: " & sName, "", 0, "HomeSeer", 0, True)
                                            tmpTimer = Nothing
                                            Continue While
                                        End If

                                    Catch ex As Exception
                                        fDEBUG_DATABASE("Exception deserializing Timer from the database: " & ex.Message)
                                        WriteMon("Error", "Exception deserializing Timer from the database: " & ex.Message, "", 0, "HomeSeer", 0, True)
                                        ' After an exception, tmpTimer is Nothing and the column
                                        ' loop keeps going. The check after the loop then keeps
                                        ' this row out of the result.
                                        tmpTimer = Nothing
                                    End Try
                                End If

                            Case Else
                                Continue For

                        End Select

                    Next

                    ' Only timers whose deserialized TimerName is non-empty are kept. The name
                    ' read from the row alone is not enough.
                    If tmpTimer IsNot Nothing _
                        AndAlso (Not StringIsNullOrEmpty(tmpTimer.TimerName)) Then
                        rTMRList.Add(tmpTimer)
                    End If

                End While

                rADODB.Close()

                ' The reader is closed before the array is returned. Finally then disposes the
                ' command and the connection.
                Return rTMRList.ToArray

            Else
                rADODB.Close()
                Return Nothing
            End If


        Catch ex As Exception
            fDEBUG_DATABASE("Exception in GetAllTimers: " & ex.Message)
            Return Nothing
        Finally
            cmdADODB.Dispose()
            dbconADODB.Close()
            dbconADODB.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves a list of timers to the database.
    ''' </summary>
    Private Function SaveTimers(ByRef TT() As clsTIMER) As Boolean

        ' A Nothing array counts as a failure. An empty array counts as success, since there is
        ' nothing to write.
        If (TT Is Nothing) Then Return False
        If TT.Count < 1 Then Return True

        Dim success = True

        Try

            ' Each timer is written with its own connection and transaction, so timers saved
            ' before a failure stay committed. Nothing elements are skipped without affecting the
            ' result.
            For Each Timer As clsTIMER In TT
                If Timer IsNot Nothing Then
                    If Not TimerAddUpdate(Timer) Then
                        success = False
                        fDEBUG_DATABASE("Updating Timer " & Timer.TimerName & " in the database FAILED.")
                        WriteMon("Database", "ERROR, Timer " & Timer.TimerName & " failed to be updated or added to the database.", "", 0, "HomeSeer", 0, True)
                    End If
                End If
            Next

            ' Returns False if any single timer failed, even though the rest of the timers were
            ' still attempted.
            Return success

        Catch ex As Exception
            fDEBUG_DATABASE("Exception in SaveTimers: " & ex.Message)
            WriteMon("Database", "ERROR, Exception in SaveTimers: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Chooses between insert and update for one timer, by name. Both a Nothing timer and an empty
    ''' name return False before the database is touched.
    ''' </summary>
    Private Function TimerAddUpdate(ByRef TMR As clsTIMER) As Boolean

        If (TMR Is Nothing) Then Return False
        If (StringIsNullOrEmpty(TMR.TimerName)) Then Return False

        fDEBUG_DATABASE("TimerAddUpdate(Timer=" & TMR.TimerName & ")")

        Dim existsdb As enumExistsDB

        ' An exception from the existence check is treated like an error result, so neither an add
        ' nor an update is attempted.
        Try
            existsdb = TimerExistsInDB(TMR.TimerName)
        Catch ex As Exception
            existsdb = enumExistsDB.Error_Occurred
        End Try

        ' Only a definite No leads to an insert and only a definite Yes leads to an update. Any
        ' other result writes nothing and returns False.
        If existsdb = enumExistsDB.No Then
            fDEBUG_DATABASE("TimerAddUpdate(Timer=" & TMR.TimerName & ") CALLING ADD")

            Return TimerAdd(TMR)

        ElseIf (existsdb = enumExistsDB.Yes) Then
            fDEBUG_DATABASE("TimerAddUpdate(Timer=" & TMR.TimerName & ") CALLING UPDATE")

            Return TimerUpdate(TMR)
        Else
            fDEBUG_DATABASE("TimerAddUpdate(Timer=" & TMR.TimerName & ") ERROR GETTING Timer IN THE DATABASE")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Adds a Timer to the database.
    ''' </summary>
    Private Function TimerAdd(ByRef TMR As clsTIMER) As Boolean

        If (TMR Is Nothing) Then Return False

        fDEBUG_DATABASE("TimerAdd(Timer=" & TMR.TimerName & ")")

        Dim dbconADODB As SQLite.SQLiteConnection = Nothing
        Dim cmdADODB As SQLite.SQLiteCommand = Nothing

        dbconADODB = GetConnectionADODB(DBOpenMode.ReadWrite, "")

        If dbconADODB Is Nothing Then Return False

        Dim transADODB As SQLite.SQLiteTransaction = Nothing

        Try
            cmdADODB = dbconADODB.CreateCommand()

            transADODB = dbconADODB.BeginTransaction()

            Dim parmByteArray As SQLiteParameter = New SQLiteParameter("@ByteArray")
            Dim myByteArray() As Byte = Nothing

            ' A failed serialization returns False here, before the INSERT is built. The
            ' transaction is disposed in Finally without a commit.
            If (Not SerializeObject(TMR, myByteArray)) Then Return False

            parmByteArray.DbType = DbType.Binary
            parmByteArray.Value = myByteArray

            Dim sSQL As New Text.StringBuilder

            sSQL.Append("INSERT INTO [Timers] (")
            sSQL.Append("[TimerNameUCASE],")
            sSQL.Append("[TimerName],")
            sSQL.Append("[object_version],")
            sSQL.Append("[object_data]")
            sSQL.Append(") VALUES (")

            sSQL.Append("@NameUCASE,")
            sSQL.Append("@Name,")
            ' The timer's Version is stored as a literal. GetAllTimers later loads only rows whose
            ' value equals the current clsTIMER Version.
            sSQL.Append(TMR.Version.ToString(P) & ",")

            sSQL.Append("@ByteArray")
            sSQL.Append(");")

            cmdADODB.CommandText = sSQL.ToString

            cmdADODB.Parameters.Add(parmByteArray)
            cmdADODB.Parameters.AddWithValue("@NameUCASE", TMR.TimerName.Trim.ToUpper)
            cmdADODB.Parameters.AddWithValue("@Name", TMR.TimerName.Trim)

            'Execute the insert.
            cmdADODB.ExecuteNonQuery()

            'Finish the transaction.
            transADODB.Commit()

            ' Success means the insert was committed. A duplicate key or any other SQLite error
            ' goes to the catch blocks below instead.
            Return True

        Catch sqlx As SQLiteException
            WriteMon("Error", "SQL Exception adding Timer record to the database: " & sqlx.Message & ", Code=" & sqlx.ErrorCode.ToString() & ", Link=" & sqlx.HelpLink, "", 0, "HomeSeer", 0, True)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Exception adding Timer record to the database: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        Finally
            If transADODB IsNot Nothing Then transADODB.Dispose()
            cmdADODB.Dispose()
            dbconADODB.Close()
            dbconADODB.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Updates the properties of a Timer in the database
    ''' </summary>
    ''' <param name="TMR">Timer properties to update</param>
    ''' <returns>True if successful, False otherwise</returns>
    Private Function TimerUpdate(ByRef TMR As clsTIMER) As Boolean

        ' Both checks must pass before a connection is opened, because the trimmed, upper-cased
        ' name is the row key.
        If (TMR Is Nothing) Then Return False
        If StringIsNullOrEmpty(TMR.TimerName) Then Return False

        fDEBUG_DATABASE("TimerUpdate(Timer=" & TMR.TimerName & ")")

        Dim dbconADODB As SQLite.SQLiteConnection = Nothing
        Dim cmdADODB As SQLite.SQLiteCommand = Nothing

        dbconADODB = GetConnectionADODB(DBOpenMode.ReadWrite, "")

        If dbconADODB Is Nothing Then Return False

        Dim transADODB As SQLite.SQLiteTransaction = Nothing

        Try
            cmdADODB = dbconADODB.CreateCommand()

            transADODB = dbconADODB.BeginTransaction()

            Dim parmByteArray As SQLiteParameter = New SQLiteParameter("@ByteArray")
            Dim myByteArray() As Byte = Nothing

            If (Not SerializeObject(TMR, myByteArray)) Then Return False

            parmByteArray.DbType = DbType.Binary
            parmByteArray.Value = myByteArray

            Dim sSQL As New Text.StringBuilder

            sSQL.Append("UPDATE [Timers] SET ")
            sSQL.Append("[TimerNameUCASE]=")
            sSQL.Append("@NameUCASE,")
            sSQL.Append("[TimerName]=")
            sSQL.Append("@Name,")
            sSQL.Append("[object_version]=")
            sSQL.Append(TMR.Version.ToString(P) & ",")

            sSQL.Append("[object_data]=@ByteArray")
            ' The row is selected by TimerNameUCASE, the same key TimerAdd writes, so names that
            ' differ only in case update the same record.
            sSQL.Append(" WHERE [TimerNameUCASE]=" & "@NameUCASE")
            sSQL.Append(";")

            cmdADODB.CommandText = sSQL.ToString

            cmdADODB.Parameters.Add(parmByteArray)
            cmdADODB.Parameters.AddWithValue("@NameUCASE", TMR.TimerName.Trim.ToUpper)
            cmdADODB.Parameters.AddWithValue("@Name", TMR.TimerName.Trim)

            'Execute the update.
            cmdADODB.ExecuteNonQuery()

            'Finish the transaction.
            transADODB.Commit()

            ' True once Commit returns. The number of rows the UPDATE changed is not checked.
            Return True

        Catch sqlx As SQLiteException
            WriteMon("Error", "SQL Exception updating Timer record in the database: " & sqlx.Message & ", Code=" & sqlx.ErrorCode.ToString() & ", Link=" & sqlx.HelpLink, "", 0, "HomeSeer", 0, True)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Exception updating Timer record in the database: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        Finally
            If transADODB IsNot Nothing Then transADODB.Dispose()
            cmdADODB.Dispose()
            dbconADODB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Builds a dictionary of categories keyed by the upper-cased category name. It returns Nothing
    ''' when the connection fails, when the table is empty, or on any exception.
    ''' </summary>
    Private Function GetAllCategories() As Concurrent.ConcurrentDictionary(Of String, clsCategoryManager.category)

        Dim dbconADODB As SQLite.SQLiteConnection = Nothing
        Dim cmdADODB As SQLite.SQLiteCommand = Nothing
        Dim rADODB As SQLite.SQLiteDataReader = Nothing

        dbconADODB = GetConnectionADODB(DBOpenMode.Read, "")

        If dbconADODB Is Nothing Then Return Nothing

        Try

            Dim tmpcat As clsCategoryManager.category

            Dim rlist As New Concurrent.ConcurrentDictionary(Of String, clsCategoryManager.category)

            Dim sName As String

            cmdADODB = dbconADODB.CreateCommand()

            cmdADODB.CommandText = "select * from Categories"

            rADODB = cmdADODB.ExecuteReader

            ' When rows exist but every one lacks a Name, the result is an empty dictionary rather
            ' than Nothing.
            If rADODB.HasRows Then
                While rADODB.Read()
                    sName = ""
                    For i As Integer = 0 To rADODB.FieldCount - 1
                        ' Unlike the timer loader, column names are matched with their exact case
                        ' here, so a column spelled "name" would never match.
                        Select Case rADODB.GetName(i)
                            Case "Name"
                                ReadDB(sName, rADODB, i)
                        End Select
                    Next
                    ' A first pass over the columns finds the name. Rows without one are skipped
                    ' before a category object is created.
                    If Not StringIsNullOrEmpty(sName) Then
                        tmpcat = New clsCategoryManager.category
                        ' In the second pass, sName is reused as a scratch string for each text
                        ' column. The Name case reads the name column again, so the order of the
                        ' columns does not matter.
                        For i As Integer = 0 To rADODB.FieldCount - 1
                            Select Case rADODB.GetName(i)
                                Case "Name"
                                    ReadDB(sName, rADODB, i)
                                    If Not StringIsNullOrEmpty(sName) Then
                                        tmpcat.Name = sName
                                    Else
                                        tmpcat.Name = "Unknown"
                                    End If
                                ' VB Select Case does not fall through, so the ImplicitList and
                                ' ExplicitExcludeList cases read nothing and those columns are
                                ' ignored.
                                Case "ImplicitList"

                                Case "guid"
                                    ReadDB(sName, rADODB, i)
                                    If Not StringIsNullOrEmpty(sName) Then
                                        tmpcat.guid = sName
                                    End If
                                Case "image"
                                    ReadDB(sName, rADODB, i)
                                    If Not StringIsNullOrEmpty(sName) Then
                                        tmpcat.image = sName
                                    End If
                                Case "ExplicitExcludeList"
                                Case "ExplicitIncludeList"
                                    ReadDB(sName, rADODB, i)
                                    If Not StringIsNullOrEmpty(sName) Then
                                        ' The include list is stored as tab-separated integers.
                                        ' For example, "12<tab><tab>7<tab>x" yields 12 and 7. The
                                        ' empty piece is skipped by the check, and "x" fails CInt
                                        ' and is dropped without a message.
                                        For Each id As String In sName.Split(vbTab)
                                            If Not StringIsNullOrEmpty(id) Then
                                                Try
                                                    tmpcat.ExplicitIncludeList.Add(CInt(id))
                                                Catch ex As Exception

                                                End Try
                                            End If
                                        Next
                                    End If
                                Case "misc"
                                    ReadDB(sName, rADODB, i)
                                Case "misc2"
                                    ReadDB(sName, rADODB, i)
                            End Select
                        Next
                        Try
                            ' TryAdd returns False when the key is already present, so of two rows
                            ' whose names differ only in case, the first one read is kept.
                            rlist.TryAdd(tmpcat.Name.ToUpper(), tmpcat)
                        Catch ex As Exception

                        End Try
                    End If
                End While
                rADODB.Close()
                Return rlist
            Else
                rADODB.Close()
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            cmdADODB.Dispose()
            dbconADODB.Close()
            dbconADODB.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reports whether a category row exists for a name, compared case-insensitively after
    ''' trimming.
    ''' </summary>
    Private Function CategoryExistsInDB(ByVal CategoryName As String) As enumExistsDB

        ' An empty name returns Error_Occurred rather than No, so callers cannot mistake it for a
        ' missing category.
        If StringIsNullOrEmpty(CategoryName) Then Return enumExistsDB.Error_Occurred

        Dim dbconADODB As SQLite.SQLiteConnection = Nothing
        Dim cmdADODB As SQLite.SQLiteCommand = Nothing
        Dim rADODB As SQLite.SQLiteDataReader = Nothing

        dbconADODB = GetConnectionADODB(DBOpenMode.Read, "")

        If dbconADODB Is Nothing Then Return enumExistsDB.Error_Occurred

        Try

            cmdADODB = dbconADODB.CreateCommand()

            ' LIMIT 1 and the HasRows check below mean the answer is only yes or no. Duplicate
            ' rows with the same upper-cased name are not counted.
            cmdADODB.CommandText = "SELECT * from Categories WHERE NameUCASE = " & "@NameUCASE" & " LIMIT 1"
            cmdADODB.Parameters.AddWithValue("@NameUCASE", CategoryName.Trim.ToUpper)

            rADODB = cmdADODB.ExecuteReader

            If rADODB.HasRows Then

                rADODB.Close()

                Return enumExistsDB.Yes

            Else
                rADODB.Close()
                Return enumExistsDB.No
            End If


        Catch ex As Exception

            Return enumExistsDB.Error_Occurred

        Finally

            cmdADODB.Dispose()
            dbconADODB.Close()
            dbconADODB.Dispose()

        End Try

    End Function

End Class
End Namespace
