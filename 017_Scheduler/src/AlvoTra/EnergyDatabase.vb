' Opens, creates, upgrades and queries a SQLite file that stores energy devices, energy readings,
' rates and graph settings. Every method reaches the file through GetConnectionADODB, which opens
' the path held in mDBFileName, so SetDB or CreateEnergyDB must set that path first. Most public
' methods hold DBLock while they use the file, and nearly all of them close and dispose their own
' connection in a Finally block. A new file gets its base tables and version 102 from
' CreateEnergyDB. AlterEnergyDB then adds columns and the Rates and graph tables and sets the
' version to 103, and GetEnergyRate needs that Rates table.
#Region "Imports"
Imports System.IO
Imports System.Threading

#End Region


Namespace AlvoTra


    Partial Friend Class EnergyDatabase

        ''' <summary>
        ''' Together with gDBFileNamePrev, this controls when GetConnectionADODB writes the "Opening
        ''' ... database" monitor line. It is set after the first such line, so later opens normally
        ''' stay quiet.
        ''' </summary>
        Dim bWroteDBName As Boolean = False
        Dim gDBFileNamePrev As String = ""
        Dim mDBFileName As String = ""
        Dim NameSet As Boolean = False

        ''' <summary>
        ''' GetEnergyRate, DB_Is_Malformed, AlterEnergyDB, VacuumEnergyDB and GetDBVersion lock this
        ''' shared object. On one instance, none of them can open the file while another of them is
        ''' still using it.
        ''' </summary>
        Dim DBLock As New Object

        Dim ExceptCount As Integer = 0

        Dim In_Compact As Boolean = False

        ''' <summary>
        ''' Finds the per-kWh rate for the moment StartTime, which is matched against the Rates
        ''' table by weekday number and time of day. EndTime is accepted but not read. If no row
        ''' matches, the default gEnergyRatekwh is returned. A failed connection or any exception
        ''' returns 0.0 instead.
        ''' </summary>
        Public Function GetEnergyRate(StartTime As DateTime, Optional EndTime As Date = Nothing) As Double
            Dim lRate As Double = gEnergyRatekwh
            Dim SQL As String = ""

            Dim conn As SQLite.SQLiteConnection = Nothing 'our connection
            Dim cmd As SQLite.SQLiteCommand = Nothing    'our command object
            Dim dr As SQLite.SQLiteDataReader = Nothing 'our datareader

            Dim dow As DayOfWeek
            Dim tod As TimeSpan


            ' The whole lookup, including the Finally cleanup and the return, runs inside the
            ' lock.
            SyncLock DBLock

                Try

                    ' An exclusive open is requested, but GetConnectionADODB only tests for
                    ' DBOpenMode.Read, so this opens the file read/write.
                    conn = GetConnectionADODB(DBOpenMode.Exclusive)
                    If conn Is Nothing Then
                        fDEBUG_DATABASE("Failed to get an exclusive connection to the Energy database in CreateEnergyDB")
                        Return 0.0
                    End If

                    ' DayOfWeek numbers Sunday as 0 through Saturday as 6, so Day_Start and
                    ' Day_End are compared with those numbers. TimeOfDay.ToString gives text like
                    ' "14:30:00".
                    dow = StartTime.DayOfWeek
                    tod = StartTime.TimeOfDay

                    cmd = conn.CreateCommand()
                    ' Example: a Wednesday at 14:30 builds "... WHERE ((3 BETWEEN Day_Start AND
                    ' Day_End) OR Everyday = 1 ) AND ('14:30:00' BETWEEN Time_Start AND
                    ' Time_End);". The time is compared as text against the Time_Start and
                    ' Time_End values.
                    SQL = "SELECT * FROM Rates WHERE ((" & CInt(dow).ToString & " BETWEEN Day_Start AND Day_End) OR Everyday = 1 ) "
                    SQL &= "AND ('" & tod.ToString & "' BETWEEN Time_Start AND Time_End);"

                    cmd.CommandText = SQL
                    dr = cmd.ExecuteReader()
                    If dr.HasRows Then
                        ' When several rate rows match, each one overwrites lRate, so the last row
                        ' the reader returns is the rate that is used.
                        While dr.Read()
                            lRate = CDbl(dr("Rate"))
                        End While
                    End If
                    dr.Close()


                Catch ex As SQLite.SQLiteException

                    WriteMon("Database", "SQL Error in getting energy rate: " + Erl().ToString + ", = " & ex.Message, "", 0, "BravoBex", 0, True)

                    Return 0.0
                Catch ex As System.Exception

                    WriteMon("Database", "General Exception Error getting energy rate: " + Erl().ToString + ", = " & ex.Message, "", 0, "BravoBex", 0, True)

                    Return 0.0
                Finally

                    If cmd IsNot Nothing Then cmd.Dispose()
                    If conn IsNot Nothing Then
                        conn.Close()
                        conn.Dispose()
                    End If

                End Try

                Return lRate

            End SyncLock
        End Function

        ''' <summary>
        ''' Builds the base schema in a new file at dbname and also makes dbname the current
        ''' database path for every later call. It returns True only after all four batches have
        ''' run. Any SQLite or general error is logged and returns False.
        ''' </summary>
        Public Function CreateEnergyDB(dbname As String) As Boolean
            Dim mSQL As String = ""
            dbname = Global_Utils.FixPath(dbname)
            ' The path is stored before the connection is opened because GetConnectionADODB reads
            ' mDBFileName. If the file does not exist yet, GetConnectionADODB creates it empty.
            mDBFileName = dbname

            Dim conn As SQLite.SQLiteConnection = Nothing 'our connection
            Dim cmd As SQLite.SQLiteCommand = Nothing    'our command object

            fDEBUG_DATABASE("Create Energy DB: " & dbname)

            Try

                conn = GetConnectionADODB(DBOpenMode.Exclusive)
                If conn Is Nothing Then
                    fDEBUG_DATABASE("Failed to get an exclusive connection to the Energy database in CreateEnergyDB")
                    Return False
                End If

                ' Control keeps a single row with ID 1. GetDBVersion reads that row, and
                ' AlterEnergyDB later adds a column to it and updates its version.
                mSQL = "CREATE TABLE [Control]("
                mSQL &= "[ID] integer NOT NULL UNIQUE,"
                mSQL &= "[Database_Version] integer NOT NULL UNIQUE"
                mSQL &= ");"

                cmd = conn.CreateCommand
                cmd.CommandText = mSQL
                cmd.ExecuteNonQuery()
                cmd.Dispose()

                mSQL = "INSERT INTO [Control] ("
                mSQL &= "[ID],[Database_Version]"
                mSQL &= ") VALUES ("
                ' A new file starts at version 102. AlterEnergyDB sets version 103 once it has
                ' added the newer tables.
                mSQL &= "1, 102"
                mSQL &= ");"

                'execute the query
                cmd = conn.CreateCommand
                cmd.CommandText = mSQL
                cmd.ExecuteNonQuery()
                cmd.Dispose()

                ' This creates the Energy table with seven columns. Because AlterEnergyDB only
                ' adds ParentRef when it counts six, a file made here never gets that column a
                ' second time.
                mSQL = "CREATE TABLE [Energy] ("
                mSQL &= "[dvRef] integer PRIMARY KEY NOT NULL,"
                mSQL &= "[Name] text,"
                mSQL &= "[Location] text,"
                mSQL &= "[Location2] text,"
                mSQL &= "[DateAdded] datetime NOT NULL,"
                mSQL &= "[EnergyType] integer,"
                mSQL &= "[ParentRef] integer"
                mSQL &= ");"

                ' Several statements are joined into one CommandText. The SQLite provider runs
                ' them in order, so the table and its three indexes are created by a single
                ' ExecuteNonQuery call.
                mSQL &= "CREATE INDEX [IX_Name] ON [Energy] ([Name]);"
                mSQL &= "CREATE INDEX [IX_Location] ON [Energy] ([Location]);"
                mSQL &= "CREATE INDEX [IX_Location_2] ON [Energy] ([Location2]);"

                'execute the query
                cmd = conn.CreateCommand
                cmd.CommandText = mSQL
                cmd.ExecuteNonQuery()
                cmd.Dispose()

                ' EnergyData holds one row per reading, linked to Energy through dvRef. The
                ' indexes on dvRef and on the start and end times serve lookups by device and by
                ' time range.
                mSQL = "CREATE TABLE [EnergyData] ("
                mSQL &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
                mSQL &= "[dvRef] integer,"
                mSQL &= "[Direction] integer,"
                mSQL &= "[Amount] real,"
                mSQL &= "[Amount_Start] datetime NOT NULL,"
                mSQL &= "[Amount_End] datetime NOT NULL,"
                mSQL &= "[Duration] integer,"
                mSQL &= "[Rate] real,"
                mSQL &= "[UserCode] integer"
                mSQL &= ");"

                mSQL &= "CREATE INDEX [IX_Ref] ON [EnergyData] ([dvRef]);"
                mSQL &= "CREATE INDEX [IX_AStart] ON [EnergyData] ([Amount_Start]);"
                mSQL &= "CREATE INDEX [IX_AEnd] ON [EnergyData] ([Amount_End]);"


                'execute the query
                cmd = conn.CreateCommand
                cmd.CommandText = mSQL
                cmd.ExecuteNonQuery()

                Return True

            Catch ex As SQLite.SQLiteException

                WriteMon("Database", "SQL Error creating ENERGY database on " + Erl().ToString + ", = " & ex.Message, "", 0, "BravoBex", 0, True)

                Return False
            Catch ex As System.Exception

                WriteMon("Database", "General Exception Error creating ENERGY database on " + Erl().ToString + ", = " & ex.Message, "", 0, "BravoBex", 0, True)

                Return False
            Finally

                If cmd IsNot Nothing Then cmd.Dispose()
                If conn IsNot Nothing Then
                    conn.Close()
                    conn.Dispose()
                End If

            End Try

        End Function

        ''' <summary>
        ''' Creates the Rates table on a connection that the caller has already opened; the caller
        ''' keeps ownership of that connection. Any error is swallowed, for example when the table
        ''' already exists. GetEnergyRate matches Day_Start, Day_End, Time_Start, Time_End and
        ''' Everyday against the requested time.
        ''' </summary>
        Public Sub CreateRateTable(ByRef SQLconnect As SQLite.SQLiteConnection)

            Dim SQL As String = ""
            Dim cmd As SQLite.SQLiteCommand = Nothing

            Try


                SQL = "CREATE TABLE [Rates] ("
                SQL &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
                SQL &= "[Day_Start] integer,"
                SQL &= "[Day_End] integer,"
                SQL &= "[Time_Start] datetime NOT NULL,"
                SQL &= "[Time_End] datetime NOT NULL,"
                SQL &= "[Rate] real,"
                SQL &= "[Everyday] integer"

                SQL &= ");"

                'execute the query
                cmd = SQLconnect.CreateCommand
                ' This command is disposed in the Finally block, but the connection passed in is
                ' left open.
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()

            Catch ex As Exception

            Finally

                cmd.Dispose()

            End Try


        End Sub

        ''' <summary>
        ''' Creates the GraphData table on a connection the caller owns. Any error is ignored here,
        ''' just as in CreateRateTable. AlterEnergyDB calls SaveDefaultGraphData right after this,
        ''' using the same connection.
        ''' </summary>
        Public Sub CreateGraphDataTable(ByRef SQLconnect As SQLite.SQLiteConnection)

            Dim SQL As String = ""
            Dim cmd As SQLite.SQLiteCommand = Nothing

            Try


                SQL = "CREATE TABLE [GraphData] ("
                SQL &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
                SQL &= "[Name] text,"
                SQL &= "[Type] integer,"
                SQL &= "[Interval] integer,"
                SQL &= "[StartDate] text,"
                SQL &= "[EndDate] text,"
                SQL &= "[GoBack] integer,"
                SQL &= "[gbInterval] integer,"
                SQL &= "[Timespan] integer,"
                SQL &= "[tsInterval] integer,"
                SQL &= "[FirstOf] integer,"
                SQL &= "[DynamicCalc] integer,"
                SQL &= "[dvRefs] text,"
                SQL &= "[Width] integer,"
                SQL &= "[Height] integer,"
                SQL &= "[MobileWidth] integer,"
                SQL &= "[MobileHeight] integer,"
                SQL &= "[DefaultGraph] integer,"
                SQL &= "[YAxis] integer,"
                SQL &= "[IsLocked] integer,"
                SQL &= "[IsVisible] integer"

                SQL &= ");"

                'execute the query
                cmd = SQLconnect.CreateCommand
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()

            Catch ex As Exception

            Finally

                cmd.Dispose()

            End Try


        End Sub

        ''' <summary>
        ''' Creates the Graphs table on a connection the caller owns. Errors are swallowed, so a
        ''' Graphs table that already exists produces no failure.
        ''' </summary>
        Public Sub CreateGraphsTable(ByRef SQLconnect As SQLite.SQLiteConnection)

            Dim SQL As String = ""
            Dim cmd As SQLite.SQLiteCommand = Nothing

            Try

                SQL = "CREATE TABLE [Graphs] ("
                SQL &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
                SQL &= "[Name] text,"
                SQL &= "[DefaultGraph] integer,"
                SQL &= "[IsLocked] integer,"
                SQL &= "[IsVisible] integer,"
                SQL &= "[MultiLayered] integer,"
                SQL &= "[dvRefs] text"

                SQL &= ");"

                'execute the query
                cmd = SQLconnect.CreateCommand
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()

            Catch ex As Exception

            Finally

                cmd.Dispose()

            End Try


        End Sub

        ''' <summary>
        ''' Creates LinkedGraphs, which holds pairs of PrimaryID and LinkedID values. It uses a
        ''' connection the caller owns and ignores any error.
        ''' </summary>
        Public Sub CreateLinkedGraphsTable(ByRef SQLconnect As SQLite.SQLiteConnection)

            Dim SQL As String = ""
            Dim cmd As SQLite.SQLiteCommand = Nothing

            Try

                SQL = "CREATE TABLE [LinkedGraphs] ("
                SQL &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
                SQL &= "[PrimaryID] integer,"
                SQL &= "[LinkedID] integer"

                SQL &= ");"

                'execute the query
                cmd = SQLconnect.CreateCommand
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()

            Catch ex As Exception

            Finally

                cmd.Dispose()

            End Try


        End Sub

        ''' <summary>
        ''' Reports the file as malformed only when GetConnectionADODB cannot return a connection.
        ''' That happens after all three failed open attempts, which also rename the file with a
        ''' "-bad" suffix. If no file exists yet, an empty one is created and the result is False.
        ''' </summary>
        Public Function DB_Is_Malformed() As Boolean
            SyncLock DBLock

                If GetConnectionADODB(DBOpenMode.ReadWrite) Is Nothing Then

                    Return True

                End If

                Return False

            End SyncLock
        End Function


        ''' <summary>
        ''' Upgrades an existing file in place and returns a log of what changed, written as bars
        ''' around each tag. Examples are "|Control Altered||Added Rates|" for a file that was
        ''' missing Rates, or "|Error|" when the connection fails. Each step has its own Try, so a
        ''' step that fails does not stop the steps after it.
        ''' </summary>
        Public Function AlterEnergyDB() As String
            fDEBUG_DATABASE("AlterEnergyDB")
            Dim conn As SQLite.SQLiteConnection = Nothing 'our connection
            Dim cmd As SQLite.SQLiteCommand = Nothing    'our command object
            Dim cmdAlter As SQLite.SQLiteCommand = Nothing
            Dim dr As SQLite.SQLiteDataReader = Nothing
            Dim SQL As String
            Dim strReturn As String = ""
            Dim bRates As Boolean = True
            Dim bGraphData As Boolean = True
            Dim bLinks As Boolean = True
            Dim bGraphs As Boolean = True

            SyncLock DBLock
                conn = GetConnectionADODB(DBOpenMode.ReadWrite)
                If conn Is Nothing Then
                    Return strReturn & "|Error|"
                End If
                Try

                    'Check Energy DB
                    Try
                        'Check to see if we've already created a dataset
                        cmd = conn.CreateCommand()
                        SQL = "SELECT * FROM Energy LIMIT 1"
                        cmd.CommandText = SQL
                        dr = cmd.ExecuteReader()
                        ' FieldCount comes from the result schema, so it works even when the
                        ' Energy table has no rows. If the table is missing, the query throws and
                        ' the inner Catch skips this step.
                        Dim iEnergyFields As Integer = dr.FieldCount
                        dr.Close()

                        'Add the ParentRef column if the table still has its original 6 columns
                        If iEnergyFields = 6 Then
                            Try
                                ' CreateEnergyDB already makes Energy with seven columns, so only
                                ' older files reach this ALTER.
                                SQL = "ALTER TABLE Energy ADD COLUMN ParentRef integer;"
                                cmdAlter = conn.CreateCommand()
                                cmdAlter.CommandText = SQL
                                cmdAlter.ExecuteNonQuery()
                                strReturn &= "|Altered|"
                            Catch
                            Finally
                                cmdAlter.Dispose()
                            End Try
                        End If
                    Catch
                        'Not really an exception, just nothing to update
                    Finally
                        cmd.Dispose()
                    End Try

                    'Check Control DB
                    Try
                        'Check to see if we've already created a dataset
                        cmd = conn.CreateCommand()
                        SQL = "SELECT * FROM control LIMIT 1"
                        cmd.CommandText = SQL
                        dr = cmd.ExecuteReader()
                        ' CreateEnergyDB creates Control with exactly two columns, so every file
                        ' it makes gets CCUpdated here the first time AlterEnergyDB runs.
                        Dim iControlFields As Integer = dr.FieldCount
                        dr.Close()

                        'Add the CCUpdated column if the table still has its original 2 columns
                        If iControlFields = 2 Then
                            Try
                                SQL = "ALTER TABLE control ADD COLUMN CCUpdated integer;"
                                cmdAlter = conn.CreateCommand()
                                cmdAlter.CommandText = SQL
                                cmdAlter.ExecuteNonQuery()
                                strReturn &= "|Control Altered|"
                            Catch
                            Finally
                                cmdAlter.Dispose()
                            End Try
                        End If
                    Catch
                        'Not really an exception, just nothing to update
                    Finally
                        cmd.Dispose()
                    End Try

                    'Update gEnergyRatekwh
                    Try
                        ' The RateUpdated setting makes this a one-time step. Once it is saved as
                        ' True, later runs skip the update.
                        If Not CBool(GetConfigSetting("", "Settings", "RateUpdated", CStr(False))) Then
                            Dim dOldRate As Double = Convert.ToDouble(GetConfigSetting("", "Settings", "gEnergyRatekwh", ".13"))
                            cmd = conn.CreateCommand
                            ' The stored rate is formatted with InvariantCulture so the SQL always
                            ' uses a period for decimals. For example, 0.13 becomes "UPDATE
                            ' EnergyData SET Rate = 0.13 WHERE Rate = 1 OR Rate = 0". Only
                            ' readings with a rate of 1 or 0 are overwritten.
                            SQL = "UPDATE EnergyData SET Rate = " & dOldRate.ToString(System.Globalization.CultureInfo.InvariantCulture) & " WHERE Rate = 1 OR Rate = 0"
                            cmd.CommandText = SQL
                            cmd.ExecuteNonQuery()

                            SaveConfigSetting("", "Settings", "RateUpdated", True, False, "")
                        End If
                    Catch
                        'Not really an exception, just nothing to update
                    Finally
                        cmd.Dispose()
                    End Try


                    'Find out which of the newer tables already exist
                    Try
                        'Get names of tables
                        cmd = conn.CreateCommand()
                        ' Each flag starts True, meaning the table is missing. A name found in
                        ' sqlite_master clears its flag, so only tables that are still missing are
                        ' created below.
                        SQL = "SELECT name FROM sqlite_master WHERE type='table' AND name='Rates' or name='GraphData' or name='LinkedGraphs' or name='Graphs';"

                        cmd.CommandText = SQL
                        dr = cmd.ExecuteReader()
                        If dr.HasRows Then
                            Do While dr.Read()

                                Select Case dr("name")
                                    Case "Rates"
                                        bRates = False
                                    Case "Graphs"
                                        bGraphs = False
                                    Case "GraphData"
                                        bGraphData = False
                                    Case "LinkedGraphs"
                                        bLinks = False
                                End Select

                            Loop

                        End If
                    Catch
                        'No data yet AKA New Database
                    Finally
                        dr.Close()
                        cmd.Dispose()
                    End Try


                    ' The Create* helpers swallow their own errors, so the tag is added to
                    ' strReturn even when a CREATE fails.
                    If bRates Then
                        CreateRateTable(conn)
                        strReturn &= "|Added Rates|"
                    End If

                    If bGraphs Then
                        CreateGraphsTable(conn)
                        strReturn &= "|Added Graphs|"
                    End If

                    If bLinks Then
                        CreateLinkedGraphsTable(conn)
                        strReturn &= "|Added LinkedGraphs|"
                    End If

                    If bGraphData Then
                        CreateGraphDataTable(conn)
                        strReturn &= "|Added GraphData|"
                        ' SaveDefaultGraphData is only called right after GraphData is newly
                        ' created, so default rows are not added twice to an existing table.
                        SaveDefaultGraphData(conn)
                    End If

                    Try

                        ' The version is set to 103 on every run, whichever steps actually changed
                        ' the file. Errors from this update are ignored.
                        SQL = "UPDATE control SET database_version=103;"
                        cmd = conn.CreateCommand()
                        cmd.CommandText = SQL
                        cmd.ExecuteNonQuery()

                    Catch
                    Finally

                        cmd.Dispose()

                    End Try

                Catch ex As SQLite.SQLiteException

                    WriteMon("Database", "SQLite Exception altering ENERGY database: " + ex.Message, "", 0, "BravoBex", 0, True)
                    strReturn &= "|Error|"

                Catch ex As System.Exception

                    WriteMon("Database", "General Exception Error altering ENERGY database: " + ex.Message, "", 0, "BravoBex", 0, True)
                    strReturn &= "|Error|"

                Finally

                    ' The connection is opened before the Try, so it is always non-null when it is
                    ' closed here.
                    conn.Close()
                    conn.Dispose()

                End Try

                Return strReturn

            End SyncLock

        End Function

        ''' <summary>
        ''' Rebuilds the file with SQLite's VACUUM to reclaim unused space, using a read/write
        ''' connection under DBLock. It returns True on success. If the open fails or VACUUM throws,
        ''' the error is logged and False is returned.
        ''' </summary>
        Function VacuumEnergyDB() As Boolean

            ' The debug line is written only when bit 256 of gDebug is set.
            If (gDebug And 256) = 256 Then _
            WriteDebugLog("VacuumEnergyDB)", 256, False, False, False, False, False)

            Dim conn As SQLite.SQLiteConnection = Nothing 'our connection
            Dim cmd As SQLite.SQLiteCommand = Nothing    'our command object

            SyncLock DBLock

                conn = Me.GetConnectionADODB(DBOpenMode.ReadWrite)
                If conn Is Nothing Then

                    Return False

                End If

                Try

                    cmd = conn.CreateCommand()
                    cmd.CommandText = "VACUUM"
                    cmd.ExecuteNonQuery()

                    Return True

                Catch ex As Exception

                    WriteMon("Error", "Energy Database Vacuum Error: " & ex.Message, "", 0, "BravoBex", 0, True)
                    Return False

                Finally

                    cmd.Dispose()
                    conn.Close()
                    conn.Dispose()

                End Try

            End SyncLock

        End Function

        ''' <summary>
        ''' Reads database_version from the Control row with ID 1. InvalidDatabase is set to True on
        ''' entry and only becomes False when a database_version column is actually read. It returns
        ''' -1 when the open fails, when there is no row, when the value is non-numeric or zero, or
        ''' when any exception occurs.
        ''' </summary>
        Function GetDBVersion(ByRef InvalidDatabase As Boolean) As Integer
            ' This is held as a Short and widened to Integer on return, so a stored version of 102
            ' comes back as 102.
            Dim ret As Short = -1
            Dim i As Integer
            Dim fn As String
            InvalidDatabase = True

            Dim conn As SQLite.SQLiteConnection = Nothing 'our connection
            Dim cmd As SQLite.SQLiteCommand = Nothing    'our command object
            Dim dr As SQLite.SQLiteDataReader = Nothing 'our datareader

            SyncLock DBLock

                ' Read mode is the only mode that opens the file read-only. If that open fails,
                ' GetConnectionADODB's second attempt retries it read/write.
                conn = GetConnectionADODB(DBOpenMode.Read)
                If conn Is Nothing Then

                    Return -1

                End If

                Try

                    cmd = conn.CreateCommand()
                    cmd.CommandText = "select database_version from Control WHERE ID = 1"

                    dr = cmd.ExecuteReader()
                    If dr.HasRows Then

                        Do While dr.Read()

                            ' Columns are matched by their lower-cased name, so "Database_Version"
                            ' still matches.
                            For i = 0 To dr.FieldCount - 1
                                fn = dr.GetName(i).ToLower

                                Select Case fn
                                    Case "database_version"
                                        InvalidDatabase = False

                                        If IsNumeric(dr.Item(i)) Then
                                            ret = dr.GetInt32(i)

                                            'Should be non Zero
                                            If ret = 0 Then ret = -1
                                        Else

                                            ret = -1

                                        End If
                                End Select
                            Next

                        Loop
                        dr.Close()
                        Return ret

                    Else

                        dr.Close()
                        Return ret

                    End If

                Catch ex As Exception

                    Return -1

                Finally

                    cmd.Dispose()
                    conn.Close()
                    conn.Dispose()

                End Try

            End SyncLock


        End Function


        ''' <summary>
        ''' Opens the file named by mDBFileName, so SetDB or CreateEnergyDB must run first. An
        ''' existing file gets up to three open attempts: the first failure waits 5 seconds and
        ''' retries, the second retries read/write so SQLite rolls back a "-journal" file left
        ''' beside it, and the third renames ".hsd" to "-bad.hsd" and returns Nothing. The caller
        ''' owns the returned connection and must close and dispose it.
        ''' </summary>
        Private Function GetConnectionADODB(ByVal Mode As DBOpenMode) As SQLite.SQLiteConnection
            ' Each open is retried by jumping back to the TryAgain label. DBOpenAttempts and
            ' bCreatedJournal keep their values across those jumps, and that is what moves each
            ' failure on to the next stage.
            Dim DBFile As String = ""
            Dim ReadOnly_Renamed As Boolean
            Dim DBOpenAttempts As Integer
            Dim bCreatedJournal As Boolean

            Dim conn As SQLite.SQLiteConnection = Nothing

            ' Only DBOpenMode.Read opens the file read-only. Every other mode, Exclusive included,
            ' opens it read/write.
            If Mode = DBOpenMode.Read Then ReadOnly_Renamed = True Else ReadOnly_Renamed = False

            DBFile = Global_Utils.FixPath(mDBFileName)
            If (gDebug And 256) = 256 Then _
            WriteDebugLog("GetADOConnection: " & DBFile, 256, False, False, False, False, False)


TryAgain:

            Try

                conn = New SQLite.SQLiteConnection()

                If (Global_Utils.FileExists(DBFile)) Then
                    ' And binds tighter than Or, so the line is written when nothing has been
                    ' logged yet. It is also written when gDBFileNamePrev is non-empty and differs
                    ' from mDBFileName.
                    If Not bWroteDBName = True Or Not gDBFileNamePrev = mDBFileName And Not gDBFileNamePrev = "" Then
                        WriteMon("Database", "Opening (Mode=" & IIf(ReadOnly_Renamed = True, "Read Only", "Read/Write") & ") up BravoBex Energy database " & DBFile, "", 0, "BravoBex", 0, True)
                        bWroteDBName = True
                    End If

                    Try
                        conn.ConnectionString = GetConnectString(DBFile, ReadOnly_Renamed)
                        conn.Open()
                    Catch ex As Exception
                        ' The failed connection is disposed before the retry; a new
                        ' SQLiteConnection is created after the jump to TryAgain.
                        conn.Dispose()

                        If DBOpenAttempts < 1 Then
                            WriteMon("Warning", "Energy Database failed to open, waiting then retrying..." + ex.Message, "", 0, "BravoBex", 0, True)
                            Thread.Sleep(5000)
                            DBOpenAttempts += 1
                            GoTo TryAgain
                        Else
                            If bCreatedJournal = False Then
                                ' A read-only open cannot roll back a journal left by a crash, so
                                ' retry read/write, where SQLite replays the journal itself. The
                                ' journal holds the recovery data and is never deleted here.
                                ReadOnly_Renamed = False
                                bCreatedJournal = True
                                GoTo TryAgain
                            Else
                                WriteMon("Error", "Energy Database failed to open.  File: " & mDBFileName & ", Exception=" & ex.Message, "", 0, "BravoBex", 0, True)
                                WriteMon("Error", "Saving malformed Energy Database.  File: " & mDBFileName.Replace(".hsd", "-bad.hsd") & ", Exception=" & ex.Message, "", 0, "BravoBex", 0, True)
                                ' Every ".hsd" in the full path is replaced, so for example
                                ' "C:\data\Energy.hsd" is moved to "C:\data\Energy-bad.hsd". If
                                ' the move throws, the outer Catch logs the error and also returns
                                ' Nothing.
                                File.Move(DBFile, DBFile.Replace(".hsd", "-bad.hsd"))
                                Return Nothing
                            End If

                        End If

                    End Try

                    Return conn

                Else

                    ' A missing file is always created and opened read/write, whatever Mode asks
                    ' for. Its missing parent folder is created first, so the empty file can be
                    ' written.
                    Try
                        'Create a new ENERGY database
                        conn.ConnectionString = GetConnectString(DBFile, False)
                        Dim dbFolder As String = Path.GetDirectoryName(DBFile)
                        If Not Directory.Exists(dbFolder) Then

                            Directory.CreateDirectory(dbFolder)

                        End If
                        ' CreateFile writes an empty SQLite file with no tables. The caller,
                        ' normally CreateEnergyDB, must then build the schema on the returned
                        ' connection.
                        SQLite.SQLiteConnection.CreateFile(DBFile)
                        conn.Open()
                        Return conn
                    Catch ex As Exception

                        WriteMon("Error", "Energy failed to be created or opened. File: " & mDBFileName & ", Exception=" & ex.Message, "", 0, "BravoBex", 0, True)
                        Return Nothing

                    End Try
                End If
            Catch ex As Exception
                WriteMon("Error", "GetConnection error " & ex.Message, "", 0, "BravoBex", 0, True)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Builds the connection string for DBFile with UTF-16 text encoding and full synchronous
        ''' writes. A read-only string looks like "data
        ''' source=C:\data\Energy.hsd;useutf16encoding=True;synchronous=Full;read only=True".
        ''' </summary>
        Private Function GetConnectString(ByVal DBFile As String, ByVal bReadOnly As Boolean) As String
            Dim strFull As String  'This is the Full ConnString.

            If String.IsNullOrEmpty(DBFile) Then
                WriteMon("Error", "DB Connection string for Energy database cannot be generated with a null file name.", "", 0, "BravoBex", 0, True)
                fDEBUG_DATABASE("DB Connection string for Energy database was called with a null database file name.")
                ' An empty name gives an empty connection string. The Open call in
                ' GetConnectionADODB then throws, and its retry stages handle the failure.
                Return ""
            Else
                If bReadOnly Then
                    strFull = "data source=" & Global_Utils.FixPath(DBFile) & ";useutf16encoding=True;synchronous=Full;read only=" & "True"
                Else
                    strFull = "data source=" & Global_Utils.FixPath(DBFile) & ";useutf16encoding=True;synchronous=Full;read only=" & "False"
                End If
            End If

            Return strFull

        End Function

        ''' <summary>
        ''' Returns the path exactly as it was stored, whether by SetDB as given or by
        ''' CreateEnergyDB after FixPath.
        ''' </summary>
        Function GetDB() As String
            GetDB = mDBFileName
        End Function

        ''' <summary>
        ''' Only stores the path and opens nothing. FixPath is applied later, each time
        ''' GetConnectionADODB builds the file name.
        ''' </summary>
        Sub SetDB(sDatapath As String)

            fDEBUG_DATABASE("SetDB Energy (" & sDatapath & ")")
            mDBFileName = sDatapath
            NameSet = True

        End Sub


    End Class

End Namespace
