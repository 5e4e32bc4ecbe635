' Persists scheduler data to a SQLite database: the categories held in gCategories, event groups
' passed in by the caller, and deletions and existence checks for events, timers and counters.
' Saving follows a check-then-write path: a save routine walks the items, an add-or-update routine
' asks an ExistsInDB function whether a row is present, and the answer picks an INSERT or an
' UPDATE. Each database routine gets its own connection from GetConnectionADODB and closes it in a
' Finally block, so no connection is shared between calls. Names are matched through a trimmed,
' upper-cased copy kept in a UCASE column, which makes lookups case-insensitive. Failures are
' reported by returning False or Error_Occurred and logging the message through WriteMon or
' fDEBUG_DATABASE.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.Data.Common
Imports System.Text
Imports System.Threading
Imports Scheduler.Classes


Namespace AlvoTra
Partial Class AlvoTrabaseOld

    ''' <summary>
    ''' Saves the categories from the gCategories CategoryManager object to the database
    ''' </summary>
    ''' <returns>Boolean, true if successful</returns>
    Private Function _SaveCategories() As Boolean

        ' Runs before any row is written, so the first save into a database without the table
        ' still finds a Categories table to insert into.
        CheckCreateCategoriesTable()

        ' Add or update each of the categories in the database to the categories list
        Dim allSaved As Boolean = True
        ' Only the value of each key/value pair is written; the dictionary key is not stored,
        ' because CategoryAddUpdate takes the row key from Category.Name.
        For Each cat As KeyValuePair(Of String, clsCategoryManager.category) In gCategories.AllCategories
            ' A category that fails to save does not stop the others from being saved, but the
            ' overall result becomes False.
            If Not CategoryAddUpdate(cat.Value) Then allSaved = False
        Next

        ' An empty AllCategories returns True, since allSaved starts True and the loop never
        ' clears it.
        Return allSaved

    End Function

    ''' <summary>
    ''' Adds or Updates a category to the database
    ''' </summary>
    ''' <param name="Category">CategoryManager.category object</param>
    ''' <returns>TRUE if successful</returns>
    Private Function CategoryAddUpdate(ByVal Category As clsCategoryManager.category) As Boolean
        ' A category without a name has nothing to match in the NameUCASE column, so it is
        ' rejected before any database access and counts as a failed save.
        If StringIsNullOrEmpty(Category.Name) Then Return False

        Dim Exists As enumExistsDB
        ' An exception from the lookup is turned into Error_Occurred, so it reaches the final
        ' Return False instead of escaping to _SaveCategories.
        Try
            Exists = CategoryExistsInDB(Category.Name)
        Catch ex As Exception
            Exists = enumExistsDB.Error_Occurred
        End Try

        ' No inserts a new row and Yes rewrites the existing one; any other result, including
        ' Error_Occurred, writes nothing.
        If Exists = enumExistsDB.No Then
            Return CategoryAdd(Category)
        ElseIf Exists = enumExistsDB.Yes Then
            Return CategoryUpdate(Category)
        End If

        Return False

    End Function

    ''' <summary>
    ''' Updates a category record on the database
    ''' </summary>
    ''' <param name="Category">CategoryManager.category object</param>
    ''' <returns>TRUE if successful</returns>
    Private Function CategoryUpdate(ByRef Category As clsCategoryManager.category) As Boolean
        ' Category is passed ByRef but is only read here.
        If Category Is Nothing Then Return False

        If StringIsNullOrEmpty(Category.Name) Then Return False

        Dim dbConn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing

        dbConn = GetConnectionADODB(DBOpenMode.ReadWrite, "")
        If dbConn Is Nothing Then
            Return False
        End If

        Dim DBTransaction As SQLiteTransaction = Nothing

        Try

            cmd = dbConn.CreateCommand()

            ' The single UPDATE runs inside a transaction that is committed only after
            ' ExecuteNonQuery succeeds; if an exception skips Commit, disposing the uncommitted
            ' transaction in Finally rolls it back.
            DBTransaction = dbConn.BeginTransaction()

            Dim sp As New System.Text.StringBuilder
            sp.Append("UPDATE [Categories] SET ")
            sp.Append("[NameUCASE]=")
            ' NameUCASE is rebuilt from the same name used in the WHERE clause, so the key of the
            ' matched row stays the same while Name can change case, e.g. a row stored as 'lights'
            ' and saved as 'Lights' keeps NameUCASE 'LIGHTS' and gets Name 'Lights'.
            sp.Append(DBTextQ(Category.Name.Trim.ToUpper) & ",")
            sp.Append("[Name]=")
            sp.Append(DBTextQ(Category.Name.Trim) & ",")
            sp.Append("[guid]=")
            sp.Append(DBTextQ(Category.guid.Trim) & ",")
            sp.Append("[image]=")
            sp.Append(DBTextQ(Category.image.Trim) & ",")
            sp.Append("[ExplicitIncludeList]=")
            ' The include list is flattened into one text value by joining its entries with tab
            ' characters, e.g. entries A and B become A, a tab, then B.
            sp.Append(DBTextQ(String.Join(vbTab, Category.ExplicitIncludeList.ToList)))
            ' The row is found by the trimmed upper-cased name, which makes the match
            ' case-insensitive. ImplicitList, ExplicitExcludeList, misc and misc2 are left as they
            ' were.
            sp.Append(" WHERE [NameUCASE]=" & DBTextQ(Category.Name.Trim.ToUpper))
            sp.Append(";")

            cmd.CommandText = sp.ToString

            ' The count of affected rows is not checked, so True means only that the statement ran
            ' without an exception.
            cmd.ExecuteNonQuery()

            DBTransaction.Commit()

            Return True

        Catch ex As SQLiteException
            ' SQLiteException is caught first so its error code and help link can be logged; any
            ' other exception logs only its message.
            WriteMon("Error", "SQL Exception updating Category record in the database: " & ex.Message & ", Code=" & ex.ErrorCode.ToString & ", Link=" & ex.HelpLink, "", 0, "HomeSeer", 0, True)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Exception updating Category record in the database: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        Finally
            ' DBTransaction is still Nothing if CreateCommand or BeginTransaction threw, hence the
            ' check before disposing.
            If DBTransaction IsNot Nothing Then DBTransaction.Dispose()
            cmd.Dispose()
            dbConn.Close()
        End Try

    End Function

    ''' <summary>Adds a category record to the database</summary>
    ''' <param name="Category">CategoryManager.category object</param>
    ''' <returns>TRUE if successful</returns>
    Private Function CategoryAdd(ByRef Category As clsCategoryManager.category) As Boolean
        ' The name check is left to CategoryAddUpdate, which rejects empty names before calling
        ' here.
        If Category Is Nothing Then Return False

        Dim dbConn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing

        dbConn = GetConnectionADODB(DBOpenMode.ReadWrite, "")
        If dbConn Is Nothing Then
            Return False
        End If

        Dim DBTransaction As SQLiteTransaction = Nothing

        Try

            cmd = dbConn.CreateCommand()

            DBTransaction = dbConn.BeginTransaction()

            Dim sp As New System.Text.StringBuilder
            ' The insert names seven columns. ID is filled by AUTOINCREMENT, ImplicitList and
            ' ExplicitExcludeList get no value, and misc and misc2 receive DBTextQ of an empty
            ' string.
            sp.Append("INSERT INTO [Categories] (")
            sp.Append("[NameUCASE],")
            sp.Append("[Name],")
            sp.Append("[guid],")
            sp.Append("[image],")
            sp.Append("[ExplicitIncludeList],")
            sp.Append("[misc],")
            sp.Append("[misc2]")
            sp.Append(") VALUES (")
            ' The first value is the lookup key, trimmed and upper-cased, e.g. ' Lights ' gives
            ' 'LIGHTS' here and 'Lights' in the Name column.
            sp.Append(DBTextQ(Category.Name.Trim.ToUpper) & ",")
            sp.Append(DBTextQ(Category.Name.Trim) & ",")
            sp.Append(DBTextQ(Category.guid.Trim) & ",")
            sp.Append(DBTextQ(Category.image.Trim) & ",")
            sp.Append(DBTextQ(String.Join(vbTab, Category.ExplicitIncludeList.ToList)) & ",")
            sp.Append(DBTextQ("") & ",")
            sp.Append(DBTextQ(""))
            sp.Append(");")

            cmd.CommandText = sp.ToString

            cmd.ExecuteNonQuery()

            ' Commit makes the row visible; an exception before this point leaves the transaction
            ' uncommitted, and disposing it in Finally discards the insert.
            DBTransaction.Commit()

            Return True

        Catch ex As SQLiteException
            WriteMon("Error", "SQL Exception adding Category record to the database: " & ex.Message & ", Code=" & ex.ErrorCode.ToString & ", Link=" & ex.HelpLink, "", 0, "HomeSeer", 0, True)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Exception adding Category record to the database: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        Finally
            If DBTransaction IsNot Nothing Then DBTransaction.Dispose()
            cmd.Dispose()
            dbConn.Close()
            dbConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' See if the category table has been created and creates it if it doesn't exist.
    ''' </summary>
    Private Sub CheckCreateCategoriesTable()

        Dim cmd As SQLiteCommand = Nothing
        Dim dbConn As SQLiteConnection = Nothing

        Dim SQL As String

        Dim rs As SQLiteDataReader = Nothing

        ' createTable stays True unless the query finds the table, so an error during the check
        ' leads to an attempted CREATE TABLE, and a failure there is logged.
        Dim createTable As Boolean = True

        ' Check for existence of table
        ' ----------------------------
        dbConn = GetConnectionADODB(DBOpenMode.ReadWrite, "")

        Try
            cmd = dbConn.CreateCommand
            ' sqlite_master lists the database's schema objects; filtering on type 'table' and the
            ' exact name returns a row only when the Categories table exists.
            SQL = "SELECT name FROM sqlite_master WHERE type='table' AND name='Categories';"
            cmd.CommandText = SQL
            rs = cmd.ExecuteReader()
            If rs.HasRows Then
                While rs.Read()
                    ' Any row whose name matches clears createTable.
                    If rs.Item("name") = "Categories" Then createTable = False
                End While
            End If
        Catch ex As Exception

        Finally
            If rs IsNot Nothing Then rs.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            If dbConn IsNot Nothing Then
                dbConn.Close()
                dbConn.Dispose()
            End If
        End Try

        ' Returning here once the table is known to exist means the CREATE statement runs only
        ' when the table is absent.
        If createTable = False Then Exit Sub

        ' Create table
        ' ------------
        dbConn = GetConnectionADODB(DBOpenMode.ReadWrite, "")

        ' A fresh connection is needed for the CREATE because the one used for the check was
        ' closed and disposed in the Finally above.
        Try
            Dim SQLString As String = ""
            SQLString = "CREATE TABLE [Categories] ("
            ' ID is the only key the table declares. NameUCASE has no unique constraint, so
            ' keeping one row per name depends on CategoryAddUpdate checking for the row before it
            ' inserts.
            SQLString &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
            SQLString &= "[NameUCASE] text,"
            SQLString &= "[Name] text,"
            SQLString &= "[guid] text,"
            SQLString &= "[image] text,"
            SQLString &= "[ImplicitList] text,"
            SQLString &= "[ExplicitExcludeList] text,"
            SQLString &= "[ExplicitIncludeList] text,"
            SQLString &= "[misc] text,"
            SQLString &= "[misc2] text"
            SQLString &= ");"

            cmd = dbConn.CreateCommand
            cmd.CommandText = SQLString
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            WriteMon("Error", "Exception creating Categories table in the database: " & ex.Message, "", 0, "HomeSeer", 0, True)
        Finally
            If rs IsNot Nothing Then rs.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            If dbConn IsNot Nothing Then
                dbConn.Close()
                dbConn.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the specified event row from the database
    ''' </summary>
    ''' <param name="evref">Integer event number to delete from the database</param>
    ''' <returns>Boolean, true if successful</returns>
    Private Function DeleteEvent(ByVal evref As Integer) As Boolean
        ' Debug output is written only when the 256 bit is set in gDebug.
        If (gDebug And 256) = 256 Then WriteDebugLog("DeleteEvent(Ref=" & evref.ToString & ")", 256, False, False, False, False, False)

        Dim dbConn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing

        dbConn = GetConnectionADODB(DBOpenMode.ReadWrite, "")
        If dbConn Is Nothing Then
            Return False
        End If

        ' msg names the step that is running so the error log can say which delete failed. Only
        ' the Events step is used here.
        Dim msg As String = "(Nothing)"

        Try
            cmd = dbConn.CreateCommand

            msg = "Events"
            ' Removes every row with that evref. The affected-row count is not checked, so
            ' deleting an event that has no row still returns True.
            cmd.CommandText = "DELETE from Events where evref = " & evref.ToString(P)
            cmd.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            WriteMon("Error", "Delete Event (" & msg & ") Error: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        Finally
            cmd.Dispose()
            dbConn.Close()
            dbConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes specified time from the database
    ''' </summary>
    ''' <param name="TimerName">String name of timer to delete</param>
    ''' <returns>Boolean, true if successful</returns>
    Private Function DeleteTimer(ByVal TimerName As String) As Boolean
        If StringIsNullOrEmpty(TimerName) Then Return False
        If (gDebug And 256) = 256 Then WriteDebugLog("DeleteTimer(Timer=" & TimerName & ")", 256, False, False, False, False, False)

        Dim dbConn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing

        dbConn = GetConnectionADODB(DBOpenMode.ReadWrite, "")
        If dbConn Is Nothing Then
            Return False
        End If

        Try
            cmd = dbConn.CreateCommand
            ' The first DELETE matches the upper-cased key column. If it removes no rows, a second
            ' DELETE matches the trimmed name against TimerName as stored. False comes back only
            ' when both remove nothing, e.g. deleting 'Porch' when no row has that name runs both
            ' statements and returns False.
            cmd.CommandText = "DELETE from Timers where [TimerNameUCASE] = " & DBTextQ(TimerName.Trim.ToUpper)

            If cmd.ExecuteNonQuery() < 1 Then
                cmd.CommandText = "DELETE from Timers where [TimerName] = " & DBTextQ(TimerName.Trim)
                If cmd.ExecuteNonQuery() < 1 Then Return False
            End If

            dbConn.Close()
            Return True
        Catch ex As Exception
            WriteMon("Error", "Delete (Timer) Error: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        Finally
            cmd.Dispose()
            dbConn.Close()
            dbConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Uses the same two-step delete as DeleteTimer on the Counters table and its CounterNameUCASE
    ''' and CounterName columns. It returns False for an empty name or when neither DELETE removes a
    ''' row.
    ''' </summary>
    Private Function DeleteCounter(ByVal CounterName As String) As Boolean
        If StringIsNullOrEmpty(CounterName) Then Return False
        If (gDebug And 256) = 256 Then WriteDebugLog("DeleteCounter(Timer=" & CounterName & ")", 256, False, False, False, False, False)

        Dim dbConn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing

        dbConn = GetConnectionADODB(DBOpenMode.ReadWrite, "")
        If dbConn Is Nothing Then
            Return False
        End If

        Try
            cmd = dbConn.CreateCommand
            cmd.CommandText = "DELETE from Counters where [CounterNameUCASE] = " & DBTextQ(CounterName.Trim.ToUpper)

            If cmd.ExecuteNonQuery() < 1 Then
                cmd.CommandText = "DELETE from Counters where [CounterName] = " & DBTextQ(CounterName.Trim)
                If cmd.ExecuteNonQuery() < 1 Then Return False
            End If

            Return True
        Catch ex As Exception
            WriteMon("Error", "Delete (Counter) Error: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        Finally
            cmd.Dispose()
            dbConn.Close()
            dbConn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Determines of an Event exists in the database and returns NO, YES, ERROR_OCCURRED
    ''' </summary>
    ''' <param name="EvRef">Long, reference to the event to look up in the database</param>
    ''' <returns>enumExistsDB, NO, YES, ERROR_OCCURRED</returns>
    Private Function EventExistsInDB(ByVal EvRef As Integer) As enumExistsDB
        fDEBUG_DATABASE("EventExistsInDB(EvRef=" & EvRef.ToString & ")")

        Dim dbConn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader = Nothing

        ' Opened in Read mode because the method only queries.
        dbConn = GetConnectionADODB(DBOpenMode.Read, "")
        If dbConn Is Nothing Then
            Return enumExistsDB.Error_Occurred
        End If

        Try
            cmd = dbConn.CreateCommand
            ' LIMIT 1 is enough because only presence matters: HasRows decides the answer and no
            ' column of the row is read.
            cmd.CommandText = "SELECT * from Events WHERE evref = " & EvRef.ToString(P) & " LIMIT 1"
            rs = cmd.ExecuteReader

            ' The reader is closed on both branches before returning, so Finally only has to
            ' release the command and the connection.
            If rs.HasRows Then
                rs.Close()
                Return enumExistsDB.Yes
            Else
                rs.Close()
                Return enumExistsDB.No
            End If
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in EventExistsInDB (EvRef=" & EvRef.ToString & "): " & ex.Message)
            Return enumExistsDB.Error_Occurred
        Finally
            cmd.Dispose()
            dbConn.Close()
            dbConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Determines of a Counter exists in the database and returns NO, YES, ERROR_OCCURRED
    ''' </summary>
    ''' <param name="CounterName">String name for Counter in the database</param>
    ''' <returns>enumExistsDB, NO, YES, ERROR_OCCURRED</returns>
    Private Function CounterExistsInDB(ByVal CounterName As String) As enumExistsDB
        ' An empty name is reported as Error_Occurred rather than No, so it is treated as an error
        ' and not as an absent counter.
        If StringIsNullOrEmpty(CounterName) Then Return enumExistsDB.Error_Occurred
        fDEBUG_DATABASE("CounterExistsInDB(Counter=" & CounterName & ")")

        Dim dbConn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader = Nothing

        dbConn = GetConnectionADODB(DBOpenMode.Read, "")
        If dbConn Is Nothing Then
            Return enumExistsDB.Error_Occurred
        End If

        Try
            cmd = dbConn.CreateCommand
            ' The match uses only the upper-cased key column; unlike DeleteCounter there is no
            ' second try against CounterName.
            cmd.CommandText = "SELECT * from Counters WHERE CounterNameUCASE = " & DBTextQ(CounterName.Trim.ToUpper) & " LIMIT 1"
            rs = cmd.ExecuteReader

            If rs.HasRows Then
                rs.Close()
                Return enumExistsDB.Yes
            Else
                rs.Close()
                Return enumExistsDB.No
            End If
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in CounterExistsInDB (Counter=" & CounterName & "): " & ex.Message)
            Return enumExistsDB.Error_Occurred
        Finally
            cmd.Dispose()
            dbConn.Close()
            dbConn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Determines of an Timer exists in the database and returns NO, YES, ERROR_OCCURRED
    ''' </summary>
    ''' <param name="TimerName">String name for timer in the database</param>
    ''' <returns>enumExistsDB, NO, YES, ERROR_OCCURRED</returns>
    Private Function TimerExistsInDB(ByVal TimerName As String) As enumExistsDB
        ' An empty timer name is reported as Error_Occurred, the same as a failed query, rather
        ' than as No.
        If StringIsNullOrEmpty(TimerName) Then Return enumExistsDB.Error_Occurred
        fDEBUG_DATABASE("TimerExistsInDB(Timer=" & TimerName & ")")

        Dim dbConn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader = Nothing

        dbConn = GetConnectionADODB(DBOpenMode.Read, "")
        If dbConn Is Nothing Then
            Return enumExistsDB.Error_Occurred
        End If

        Try
            cmd = dbConn.CreateCommand
            ' The lookup uses only TimerNameUCASE with the trimmed upper-cased name, e.g. 'porch '
            ' and 'Porch' both look for 'PORCH'.
            cmd.CommandText = "SELECT * from Timers WHERE TimerNameUCASE = " & DBTextQ(TimerName.Trim.ToUpper) & " LIMIT 1"
            rs = cmd.ExecuteReader

            If rs.HasRows Then
                rs.Close()
                Return enumExistsDB.Yes
            Else
                rs.Close()
                Return enumExistsDB.No
            End If
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in TimerExistsInDB (Timer=" & TimerName & "): " & ex.Message)
            Return enumExistsDB.Error_Occurred
        Finally
            cmd.Dispose()
            dbConn.Close()
            dbConn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Saves the event groups to the database
    ''' </summary>
    ''' <param name="Groups">Array of EventGroup objects</param>
    ''' <returns>TRUE if successful</returns>
    Private Function SaveEventGroups(ByRef Groups() As EventGroup) As Boolean

        ' A Nothing array counts as a failure. An empty array counts as success and touches no
        ' database.
        If Groups Is Nothing Then Return False

        If Groups.Count < 1 Then Return True

        Dim dbSuccess As Boolean = True

        Try
            For Each eg As EventGroup In Groups
                ' Nothing entries are skipped without changing the result; AndAlso keeps
                ' EventGroupAddUpdate from being called for them. Each failed group is logged, and
                ' the loop goes on to the rest.
                If eg IsNot Nothing AndAlso EventGroupAddUpdate(eg) = False Then
                    dbSuccess = False
                    fDEBUG_DATABASE("Updating event group " & eg.Group & " in the database FAILED.")
                    WriteMon("Database", "ERROR, event group " & eg.Group & " failed to be updated or added to the database.", "", 0, "HomeSeer", 0, True)
                End If
            Next

            Return dbSuccess
        Catch ex As Exception
            ' An exception thrown inside the loop stops processing of the remaining groups and
            ' returns False.
            fDEBUG_DATABASE("Exception in SaveEventGroups: " & ex.Message)
            WriteMon("Database", "ERROR, Exception in SaveEventGroups: " & ex.Message, "", 0, "HomeSeer", 0, True)

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Chooses between EventGroupAdd and EventGroupUpdate from the answer of EventGroupExistsInDB,
    ''' in the same way CategoryAddUpdate does. A missing group, an empty name or Error_Occurred
    ''' writes nothing and returns False.
    ''' </summary>
    Private Function EventGroupAddUpdate(ByRef Group As EventGroup) As Boolean
        If Group Is Nothing Then Return False

        If StringIsNullOrEmpty(Group.Group) Then Return False

        fDEBUG_DATABASE("EventGroupAddUpdate(Group=" & Group.Group & ")")

        Dim Exists As enumExistsDB
        Try
            Exists = EventGroupExistsInDB(Group.Group)
        Catch ex As Exception
            Exists = enumExistsDB.Error_Occurred
        End Try

        If Exists = enumExistsDB.No Then
            fDEBUG_DATABASE("EventGroupAddUpdate(Group=" & Group.Group & ") CALLING ADD")
            Return EventGroupAdd(Group)
        ElseIf Exists = enumExistsDB.Yes Then
            fDEBUG_DATABASE("EventGroupAddUpdate(Group=" & Group.Group & ") CALLING UPDATE")
            Return EventGroupUpdate(Group)
        End If

        fDEBUG_DATABASE("EventGroupAddUpdate(Group=" & Group.Group & ") ERROR GETTING EVENT GROUP IN THE DATABASE")
        Return False

    End Function

    ''' <param name="Group">EventGroup object to add to the database</param>
    ''' <returns>BOOLEAN, true if AddEventGroup is successful</returns>
    Private Function EventGroupAdd(ByRef Group As EventGroup) As Boolean
        If Group Is Nothing Then Return False

        fDEBUG_DATABASE("AddEventGroup(Group=" & Group.Group & ")")
        Dim dbConn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing

        dbConn = GetConnectionADODB(DBOpenMode.ReadWrite, "")
        If dbConn Is Nothing Then
            Return False
        End If

        Dim DBTransaction As SQLiteTransaction = Nothing

        Try
            cmd = dbConn.CreateCommand()
            DBTransaction = dbConn.BeginTransaction()

            ' build the binary parameter
            Dim byteParam As New SQLiteParameter("@ByteArray")
            Dim lObjectData() As Byte = Nothing
            ' The whole group object is serialized to bytes. If that fails, the method returns
            ' before any SQL runs, and the transaction, never committed, is disposed in Finally.
            If SerializeObject(Group, lObjectData) = False Then
                Return False
            End If
            ' The bytes are bound as a Binary parameter, unlike the text columns, which go into
            ' the SQL string through DBTextQ.
            byteParam.DbType = DbType.Binary
            byteParam.Value = lObjectData

            Dim sp As New System.Text.StringBuilder
            sp.Append("INSERT INTO [EventGroups] (")
            sp.Append("[GroupUCASE],")
            sp.Append("[Group],")
            sp.Append("[object_version],")
            sp.Append("[object_data]")
            sp.Append(") VALUES (")
            sp.Append(DBTextQ(Group.Group.Trim.ToUpper) & ",")
            sp.Append(DBTextQ(Group.Group.Trim) & ",")
            ' object_version stores Group.Version as a number next to the serialized data.
            sp.Append(Group.Version.ToString(P) & ",")
            sp.Append("@ByteArray")
            sp.Append(");")

            cmd.CommandText = sp.ToString()
            ' The parameter name @ByteArray must match the placeholder written into the VALUES
            ' list above, or the insert has no value to bind.
            cmd.Parameters.Add(byteParam)
            cmd.ExecuteNonQuery()

            DBTransaction.Commit()

            Return True

        Catch ex As SQLiteException
            WriteMon("Error", "SQL Exception adding event group record to the database: " & ex.Message & ", Code=" & ex.ErrorCode.ToString & ", Link=" & ex.HelpLink, "", 0, "HomeSeer", 0, True)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Exception adding event group record to the database: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        Finally
            If DBTransaction IsNot Nothing Then DBTransaction.Dispose()
            cmd.Dispose()
            dbConn.Close()
            dbConn.Dispose()
        End Try

    End Function

End Class
End Namespace
