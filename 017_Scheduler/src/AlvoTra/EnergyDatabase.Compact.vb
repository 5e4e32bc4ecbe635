#Region "Imports"
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler.Scheduler
Imports System.Data.SQLite
Imports Utility
#End Region

Namespace AlvoTra

    Partial Class EnergyDatabase

        ''' <summary>
        ''' Returns the number of rows in EnergyData, or -1 when the connection cannot be opened or
        ''' the query fails.
        ''' </summary>
        Public Function CountEnergyDetail() As Integer

            ' Bit 256 of gDebug turns on this trace line.
            If (gDebug And 256) = 256 Then Call WriteDebugLog("CountEnergyDetail", 256, False, False, False, False, False)

            'note: this function is created and declared as a function that returns an integer

            'declare a SQLite database connection object
            Dim DBconnect As SQLiteConnection = Nothing
            'declare a command object.
            'a command object holds the SQL string that is to be executed and also holds the parameters
            Dim SQLcommand As SQLiteCommand = Nothing
            'declare a reader object.
            'a reader object is used to read or extract data from the database 
            Dim SQLreader As SQLiteDataReader = Nothing

            'used to hold the value of the count of the number of rows of data in a table in the database
            Dim rowcount As Integer = 0

            ' The Return statements inside this block still run the Finally, so the connection is
            ' closed before the lock is released.
            SyncLock DBLock
                'open a read/write connection to the energy database
                DBconnect = GetConnectionADODB(DBOpenMode.ReadWrite)

                'verify that the DBconnect is not null
                If DBconnect Is Nothing Then
                    ' -1 means the count could not be taken. 0 is a real empty table.
                    Return -1
                End If

                'we catch any exceptions that come up while working with the database.
                'you should always do this, it helps catch programming bugs.
                Try
                    'create a command object
                    SQLcommand = DBconnect.CreateCommand()
                    'supply it the SQL and parameters to execute
                    SQLcommand.CommandText = "SELECT Count(*) from [EnergyData]"
                    'and execute the command returning the results to a reader object so they can be processed
                    SQLreader = SQLcommand.ExecuteReader()
                    'now that we have a reader object with the data from the table we can read through the data and process it
                    'First check that whether the reader object has any data and if so continue
                    If SQLreader.HasRows Then
                        'read each row of data from the table into the reader object
                        While SQLreader.Read()
                            'process that row of data by number of fields in the row
                            'we assume that there is only one field with any data, the first field [field (0)]
                            For iLoop = 0 To SQLreader.FieldCount - 1
                                'we should check what the field name is before we process its contents
                                If (SQLreader.GetName(iLoop).ToString.Trim.ToLower = "count(*)") Then
                                    ReadDB(rowcount, SQLreader, iLoop)
                                    Exit For
                                End If
                            Next 'next field of data and repeat
                        End While
                        'close the reader object since we have completed our database operation
                        SQLreader.Close()
                    Else
                        'if there are no rows of data in the reader object from the SQL query we still gotta close the object.
                        'it was OK, there's just no data to process
                        SQLreader.Close()
                    End If

                    Return rowcount
                Catch ex As Exception
                    'an error occured processing the database
                    Call WriteMon("Error", "CountEnergyDetail Error: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    Return -1
                Finally
                    'we close the command but no big deal if we did not get this far.
                    SQLcommand.Dispose()

                    'close the database connection. 
                    'we want to make sure that we do not leave database connections open.
                    'if we do the database may have trouble with other processes, locks your DB
                    DBconnect.Close()

                    'note: This closing stuff is kinda important.  if the program does not close
                    'the database connection then SQLite can 'lock' the database file. This is 
                    'normally temporary but should be good practice to clean up after youself.

                    'so you should make sure that the Close() statement above is in all possible code paths.
                    'this would include anywhere your code could break out of processing this function such 
                    'as the return statement above in the Catch exception handler.

                    'Also, make sure that you dont try to Close() a database object which has already been Closed. 
                    'I'm not sure if that could cause an issue or not, but as good practice don't try to Close() something
                    'twice, and only Close() something which is Open.
                    DBconnect.Dispose()
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Merges older readings into coarser blocks by age (30 days, 7 days, 1 day, 4 hours, 1
        ''' hour, 20 minutes), then runs CompactToSizeLimit on the last four months. Returns rows removed, or -1
        ''' if already running or on an exception.
        ''' </summary>
        Friend Function Compact_Energy_Data() As Integer

            ' In_Compact stays set for a whole run, so a second call returns -1 instead of
            ' compacting at the same time.
            If In_Compact Then Return -1

            In_Compact = True

            WriteMon("Energy DB Info", "Energy database compaction initiated.", "", 0, "HomeSeer", 0, True)

            Dim WindowRecordLimit As Integer

            'Get number of records in the DB, return if no records
            Dim NumRecords As Integer = 0
            'Get number of records in the DB not included ins avings, return if no records
            Dim NumRecords_afterSave As Integer = 0

            Dim eDataList As List(Of EnergyAPIModule.EnergyData) = Nothing

            Dim StartDate As DateTime = Nothing
            Dim EndDate As DateTime = Nothing
            Dim TempDate As DateTime

            Try

                NumRecords = CountEnergyDetail()

                ' A count of 0 or a failed count (-1) skips all tiers and only vacuums.
                If NumRecords < 1 Then 'no records 
                    'do a sanity check on the DB incase its not being cleaned up nightly
                    WriteMon("Energy DB Info", "No Records. Vacuuming database to condense.", "", 0, "HomeSeer", 0, True)
                    VacuumEnergyDB()

                Else
                    'first check for anything older than 10+ years... lets just put all those into monthly
                    WriteMon("Energy DB Info", "Compacting data older than 10 years...", "", 0, "HomeSeer", 0, True)

                    EndDate = Now.AddYears(-10)
                    EndDate = New Date(EndDate.Year, EndDate.Month, 1)

                    StartDate = Now.AddYears(-50)

                    eDataList = GetEnergyDataMatch_byDevice_Date("-1", StartDate, EndDate)
                    If eDataList Is Nothing OrElse eDataList.Count < 1 Then
                        'nothing to compact in this window
                    Else

                        WindowRecordLimit = GetEnergyRefs(StartDate, EndDate)
                        ' The 10 to 50 year window is 40 years, which is 480 thirty-day blocks.
                        ' Compaction only runs when there are more readings than 480 per count
                        ' from GetEnergyRefs.
                        WindowRecordLimit *= 60 * 8
                        If eDataList.Count > WindowRecordLimit Then
                            ' A false result skips every later tier. CompactDone still logs
                            ' completion and clears In_Compact.
                            If Not Compact_Energy_Data_Util(eDataList, New TimeSpan(30, 0, 0, 0)) Then GoTo CompactDone
                        End If
                    End If

                    WriteMon("Energy DB Info", "Compacting data older than 5 years...", "", 0, "HomeSeer", 0, True)
                    'the first day of the month 5 years ago
                    TempDate = Now.AddYears(-5)
                    EndDate = New Date(TempDate.Year, TempDate.Month, 1)
                    ' Moves EndDate to the nearest Sunday so that the weekly blocks line up.
                    ' Monday to Wednesday step back 1 to 3 days, and Thursday to Saturday step
                    ' forward 3 to 1 days. For example, a month that starts on a Wednesday ends
                    ' the window on the Sunday 3 days earlier.
                    Select Case EndDate.DayOfWeek
                        Case DayOfWeek.Monday : EndDate = EndDate.AddDays(-1)
                        Case DayOfWeek.Tuesday : EndDate = EndDate.AddDays(-2)
                        Case DayOfWeek.Wednesday : EndDate = EndDate.AddDays(-3)
                        Case DayOfWeek.Thursday : EndDate = EndDate.AddDays(+3)
                        Case DayOfWeek.Friday : EndDate = EndDate.AddDays(+2)
                        Case DayOfWeek.Saturday : EndDate = EndDate.AddDays(+1)
                        Case Else
                    End Select

                    'the first day of the month 10 years ago
                    TempDate = Now.AddYears(-10)
                    StartDate = New Date(TempDate.Year, TempDate.Month, 1)
                    'get all these records
                    eDataList = GetEnergyDataMatch_byDevice_Date("-1", StartDate, EndDate)
                    If eDataList Is Nothing OrElse eDataList.Count < 1 Then
                        'nothing to compact in this window
                    Else
                        WindowRecordLimit = GetEnergyRefs(StartDate, EndDate)
                        ' 5 years of weekly blocks is 52 * 5 = 260 per count from GetEnergyRefs.
                        WindowRecordLimit *= 260

                        'If we have more than that number of Records for that Window then compact
                        If eDataList.Count > WindowRecordLimit Then
                            If Not Compact_Energy_Data_Util(eDataList, New TimeSpan(7, 0, 0, 0)) Then GoTo CompactDone
                        End If
                    End If


                    WriteMon("Energy DB Info", "Compacting data older than 3 years...", "", 0, "HomeSeer", 0, True)

                    'the first day of the month 3 years ago
                    TempDate = Now.AddYears(-3)
                    EndDate = New Date(TempDate.Year, TempDate.Month, 1)

                    'the first day of the month 5 years ago
                    TempDate = Now.AddYears(-5)
                    StartDate = New Date(TempDate.Year, TempDate.Month, 1)

                    eDataList = GetEnergyDataMatch_byDevice_Date("-1", StartDate, EndDate)
                    If eDataList Is Nothing OrElse eDataList.Count < 1 Then
                        'nothing to compact in this window
                    Else
                        WindowRecordLimit = GetEnergyRefs(StartDate, EndDate)
                        ' The 3 to 5 year window is two years, up to 731 days (one leap day), so
                        ' at most 731 daily rows per count.
                        WindowRecordLimit *= 731

                        'If we have more than that number of Records for that Window then compact 
                        If eDataList.Count > WindowRecordLimit Then
                            If Not Compact_Energy_Data_Util(eDataList, New TimeSpan(1, 0, 0, 0)) Then GoTo CompactDone
                        End If
                    End If 

                    'the first day of the month 2 years ago
                    TempDate = Now.AddYears(-2)
                    EndDate = New Date(TempDate.Year, TempDate.Month, 1)
                    'the first day of the month 3 years ago
                    TempDate = Now.AddYears(-3)
                    StartDate = New Date(TempDate.Year, TempDate.Month, 1)

                    'get all these records														
                    eDataList = GetEnergyDataMatch_byDevice_Date("-1", StartDate, EndDate)
                    If eDataList Is Nothing OrElse eDataList.Count < 1 Then
                        'nothing to compact in this window
                    Else
                        WindowRecordLimit = GetEnergyRefs(StartDate, EndDate)
                        ' One 366-day year of 4-hour blocks is 366 * 6 = 2196.
                        WindowRecordLimit *= 2196

                        'If we have more than that number of Records for that Window then compact
                        If eDataList.Count > WindowRecordLimit Then
                            If Not Compact_Energy_Data_Util(eDataList, New TimeSpan(4, 0, 0)) Then GoTo CompactDone
                        End If
                    End If

                    WriteMon("Energy DB Info", "Compacting data older than 1 year...", "", 0, "HomeSeer", 0, True)

                    'the first day of the month a year ago
                    TempDate = Now.AddYears(-1)
                    EndDate = New Date(TempDate.Year, TempDate.Month, 1)
                    'the first day of the month 2 years ago
                    TempDate = Now.AddYears(-2)
                    StartDate = New Date(TempDate.Year, TempDate.Month, 1)

                    'get all these records
                    eDataList = GetEnergyDataMatch_byDevice_Date("-1", StartDate, EndDate)
                    If eDataList Is Nothing OrElse eDataList.Count < 1 Then
                        'nothing to compact in this window
                    Else
                        WindowRecordLimit = GetEnergyRefs(StartDate, EndDate)
                        ' One 366-day year of hourly blocks is 366 * 24 = 8784.
                        WindowRecordLimit *= 8784

                        'If we have more than that number of Records for that Window then compact
                        If eDataList.Count > WindowRecordLimit Then
                            If Not Compact_Energy_Data_Util(eDataList, New TimeSpan(1, 0, 0)) Then GoTo CompactDone
                        End If
                    End If

                    WriteMon("Energy DB Info", "Compacting data older than 4 months...", "", 0, "HomeSeer", 0, True)

                    'all but the most recent 4 months
                    EndDate = Now.AddMonths(-4)
                    'the first day of the month a year ago
                    TempDate = Now.AddYears(-1)
                    StartDate = New Date(TempDate.Year, TempDate.Month, 1)

                    'get all these records
                    eDataList = GetEnergyDataMatch_byDevice_Date("-1", StartDate, EndDate)
                    If eDataList Is Nothing OrElse eDataList.Count < 1 Then
                        'nothing to compact in this window
                    Else
                        WindowRecordLimit = GetEnergyRefs(StartDate, EndDate)
                        ' 366 days of 20-minute blocks is 366 * 72 = 26352.
                        WindowRecordLimit *= 26352

                        'If we have more than that number of Records for that Window then compact
                        If eDataList.Count > WindowRecordLimit Then
                            If Not Compact_Energy_Data_Util(eDataList, New TimeSpan(0, 20, 0)) Then GoTo CompactDone
                        End If
                    End If

                    WriteMon("Energy DB Info", "Compacting remaining data...", "", 0, "HomeSeer", 0, True)

                    'we need to compact those last 4 months
                    CompactToSizeLimit()

                End If
CompactDone:
                WriteMon("Energy DB Info", "All energy database compacting routines completed.", "", 0, "HomeSeer", 0, True)

                ' Must be cleared on every path. The Catch below clears it too, or every later
                ' call would return -1.
                In_Compact = False

                If NumRecords < 1 Then Return NumRecords
                NumRecords_afterSave = CountEnergyDetail()
                If NumRecords_afterSave < 1 Then Return NumRecords_afterSave
                ' Returns the number of rows removed. For example, 10000 before and 7000 after
                ' returns 3000. A count failure (-1) or an empty table after compaction is
                ' returned as is.
                Return NumRecords - NumRecords_afterSave

            Catch ex As Exception
                In_Compact = False
                ' ExceptCount keeps its value across calls. Exceptions one to nine only go to the
                ' debug log, and the tenth goes to the monitor and resets the count.
                ExceptCount += 1
                If ExceptCount < 10 Then
                    fDEBUG_DATABASE("Exception in Compact_Energy_Data: " & ex.Message)
                Else
                    ExceptCount = 0
                    'write to monitor and the log
                    Call WriteMon("Error", "Exception compacting the energy database data: " & ex.Message, "", 0, "Database_Energy/Compact_Energy_Data", Err.Number, True)
                End If
                Return -1
            End Try

        End Function

        ''' <summary>
        ''' Merges the readings of the last four months into blocks of a computed length, one device
        ''' at a time, repeating until the database file is no larger than gEnergySizeMB.
        ''' </summary>
        Private Function CompactToSizeLimit() As Boolean
            Dim eDataList As List(Of EnergyAPIModule.EnergyData)
            Dim eData As EnergyAPIModule.EnergyData = Nothing
            Dim SQL As String
            Dim dt As DataTable
            Dim dt_Now As Date
            Dim fullDate As Date
            Dim sDate As String
            Dim sTime As String
            Dim sSep As String
            Dim culture As CultureInfo
            Dim dtf As DateTimeFormatInfo
            Dim tmAdd As Single = 0
            Dim tempDur As Single = 0
            Dim StartTime As Date = Nothing
            Dim tempAmount As Single = 0
            Dim tempAmount_added As Single
            Dim iDuration As Integer
            Dim tempRate As Single = 0
            Dim IDList As List(Of Integer)
            Dim dvRef As Integer
            Dim tSB As StringBuilder
            Dim tRows As Integer = 0
            Dim tCount As Integer = 0
            Dim dbconnect As SQLiteConnection = Nothing
            Dim dbcommand As SQLiteCommand = Nothing
            Dim tsize As Single
            Dim sfsize As String
            Dim b_proceed As Boolean = False
            Dim strLineEnding As String = ""
            Dim b_gap As Boolean = False
            Dim prevRows As Integer = 0
            ' Dates are rewritten to yyyy-MM-dd HH:mm:ss once, before the loop. The string
            ' comparisons on Amount_Start below depend on that format.
            Call ReProcessEnergyDates()

CEDUStart:
            prevRows = CountEnergyDetail()
            'DB size in MB
            Call VacuumEnergyDB()

            ' File size in MB, for example 52,428,800 bytes / 1,048,576 = 50 MB. The vacuum above
            ' runs first so that freed pages are not counted.
            tsize = GetFileSize(HSDBEnergy.GetDB) / (1024 * 1024)

            'Dont need to compact
            If tsize <= gEnergySizeMB Then 'MB
                Call WriteMon("Energy DB", "Database is " & tsize & " MB in size. No further compaction needed.", "", 0, "HomeSeer", 0, True)
                Exit Function
            End If

            Call WriteMon("Energy DB", "Database is " & tsize - gEnergySizeMB & " MB larger than required and will have the data compacted.", "", 0, "HomeSeer", 0, True)

            'get current computer format
            culture = New CultureInfo(CultureInfo.CurrentCulture.Name)
            'get the culture date time format info
            dtf = culture.DateTimeFormat
            sDate = dtf.ShortDatePattern
            sTime = dtf.LongTimePattern
            sSep = dtf.DateSeparator

            'Remove the year from the sdate value
            sfsize = sDate
            sfsize = sfsize.Replace("y", "")
            sfsize = sfsize.Replace("Y", "")


            If sfsize.Substring(0, 1) = sSep Then
                sfsize = sfsize.Substring(1, sfsize.Length - 1)
            ElseIf sfsize.Substring(sfsize.Length - 1, 1) = sSep Then
                sfsize = sfsize.Substring(0, sfsize.Length - 1)
            ElseIf sfsize.Contains(sSep & sSep) Then
                sfsize.Replace(sSep & sSep, sSep)
            End If

            Call WriteMon("Energy DB", "Calculating compact ratio.", "", 0, "HomeSeer", 0, True)

            'Get the start date
            fullDate = DateAdd(DateInterval.Month, -4, Now)
            SQL = "SELECT COUNT(ID) as Total, SUM(Duration) as TimeTotal FROM [EnergyData]" &
                " WHERE [Amount_Start] >= '" & fullDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            dt = ProcessSQL(SQL)
            If dt.Rows.Count > 0 AndAlso CLng(dt.Rows.Item(0)("Total")) > 0 Then
                ' iDuration is about twice the average stored duration, in whole seconds, since
                ' the Ceiling is taken after multiplying back by 60. For example, an average of
                ' 100.4 s gives 200.8, rounded up to 201 s. Merged rows are longer than the ones
                ' they replace, so each pass through CEDUStart roughly doubles the block length
                ' again.
                iDuration = Math.Ceiling(CSng(CSng(dt.Rows.Item(0)("TimeTotal") / dt.Rows.Item(0)("Total")) * 2 / 60) * 60)
            Else
                Call WriteMon("Error", "Exception in the ENERGY database retrieving data from the EnergyData table", "", 0, "HomeSeer", 0, True)
                Exit Function
            End If

            Call WriteMon("Energy DB", "Records will be compacted to " & iDuration / 60 & " minute blocks of data.", "", 0, "HomeSeer", 0, True)

            'Get the start date
            fullDate = DateAdd(DateInterval.Month, -4, Now)
            'Get all refs to compact
            IDList = GetEnergy_Refs(fullDate.ToString, "")

            Call WriteMon("Energy Database", "Generating compaction records.", "", 0, "HomeSeer", 0, True)

            Try
                'Create the records for each device
                For Each dvRef In IDList
                    'Reset the temp data
                    tempAmount = 0
                    tempRate = 0
                    tempDur = 0
                    tCount = 0
                    tRows = 0

                    'Get all the records
                    SQL = "SELECT * FROM [EnergyData] WHERE dvRef =" & dvRef & " AND [Amount_Start] >= '" & fullDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) &
                        "' AND [Direction] = 1 AND [Duration] < " & iDuration & " AND [Duration] >= 0 ORDER BY [Amount_Start]"
                    eDataList = GetEnergyDataUtil(SQL)

                    'Only process if there are records
                    If eDataList.Count > 0 Then

                        tRows = 0
                        tSB = New StringBuilder

                        tSB.Append("BEGIN TRANSACTION;")
                        b_proceed = True

                        StartTime = Nothing
                        strLineEnding = ""

                        'Delete these records
                        tSB.Append("DELETE FROM [EnergyData] WHERE [dvRef] = " & dvRef & " AND [Amount_Start] >= '" & fullDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) &
                            "' AND [Direction] = 1 AND [Duration] < " & iDuration & ";")

                        'Create the data sets
                        For Each eData In eDataList
                            dt_Now = eData.Amount_Start.ToString(sDate & " " & sTime)

                            ' StartTime is Nothing (year 1) until the first reading of a device
                            ' opens a block.
                            If StartTime.Date.Year = 1 Then StartTime = dt_Now
                            tempAmount += eData.Amount
                            tempDur += eData.Duration
                            tempRate += eData.Rate
                            tCount += 1

                            ' A block closes when its summed duration reaches iDuration, or when a
                            ' reading starts more than iDuration seconds after the block began, so
                            ' a gap in the data never gets merged into one block.
                            b_gap = dt_Now > DateAdd(DateInterval.Second, iDuration, StartTime)
                            If tempDur >= iDuration Or b_gap Then
                                'the block is full, carry the overflow into the next block
                                tmAdd = tempDur - iDuration
                                If b_gap Then
                                    ' The reading after the gap is moved whole into the next block.
                                    tmAdd = eData.Duration
                                    tempRate -= eData.Rate
                                    tCount -= 1
                                End If
                                If tCount > 0 Then tempRate /= tCount


                                If tmAdd > 0 Then
                                    tempAmount_added = eData.Amount * (tmAdd / eData.Duration)
                                Else
                                    ' When nothing overflows the block, tmAdd can be
                                    ' zero or negative. Setting it to Nothing makes it 0, so
                                    ' nothing is carried over.
                                    tmAdd = Nothing
                                    tempAmount_added = 0
                                End If
                                If b_gap Then tempAmount_added = eData.Amount

                                tempAmount -= tempAmount_added
                                tempDur -= tmAdd

                                'Connecting string
                                If tRows Mod 100 = 0 Or tRows = 0 Then
                                    tSB.Append("INSERT INTO [EnergyData] ([dvRef],[Direction],[Amount],[Amount_Start],[Amount_End],[Duration],[Rate],[UserCode]) VALUES ")
                                End If

                                'add the data for consolidating 
                                tSB.Append("(" & dvRef & ",1," & tempAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",'" & StartTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','" &
                                           DateAdd(DateInterval.Second, iDuration, StartTime).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'," &
                                           tempDur.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & tempRate.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",0)")

                                'increment the temp row counter
                                tRows += 1

                                ' tRows counts merged blocks, not readings, so it normally stays
                                ' below eDataList.Count and the last closed block usually ends
                                ' with ",". The trailing-row code below finishes the statement.
                                If tRows Mod 100 = 0 Or tRows = eDataList.Count Then
                                    strLineEnding = ";"
                                Else
                                    strLineEnding = ","
                                End If
                                tSB.Append(strLineEnding)

                                ' The next block starts tmAdd seconds before the current reading's
                                ' start, so the carried-over seconds keep their place in time.
                                StartTime = DateAdd(DateInterval.Second, -tmAdd, dt_Now)

                                'Reset the data
                                tempAmount = tempAmount_added
                                tempDur = tmAdd
                                ' The rate average starts from zero for the new block, so the
                                ' carried-over part adds nothing to its Rate and is not counted in
                                ' tCount.
                                tempRate = 0
                                tCount = 0
                                If b_gap Then
                                    ' After a gap the moved reading opens the new block.
                                    StartTime = dt_Now
                                    tempRate = eData.Rate
                                    tCount = 1
                                End If
                            End If

                        Next

                        'Add the last row
                        If tempDur > 0 Then
                            ' If the last written tuple ended with ",", the final row continues
                            ' that INSERT. Otherwise (after ";" or when no block closed at all) it
                            ' needs a fresh INSERT keyword.
                            If strLineEnding <> "," Then
                                tSB.Append("INSERT INTO [EnergyData] ([dvRef],[Direction],[Amount],[Amount_Start],[Amount_End],[Duration],[Rate],[UserCode]) VALUES ")
                            End If
                            tSB.Append("(" & dvRef & ",1," & tempAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",'" & StartTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','" &
                                       DateAdd(DateInterval.Second, iDuration, StartTime).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'," &
                                       tempDur.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & tempRate.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",0);")
                        Else
                            ' No leftover duration means the trailing "," is swapped for ";" so
                            ' the batch stays valid SQL.
                            If strLineEnding = "," Then
                                tSB.Remove(tSB.Length - 1, 1)
                                tSB.Append(";")
                            End If
                        End If

                        'Complete the string
                        tSB.Append("END TRANSACTION;")

                        'Execute the sql command
                        If b_proceed Then
                            Call WriteMon("Energy DB", "SQL statments completed. Modifying database for Ref " & dvRef & ".", "", 0, "HomeSeer", 0, True)

                            'Insert the data into the database table
                            dbconnect = GetConnectionADODB(DBOpenMode.ReadWrite)

                            'verify that the DBconnect is not null
                            If dbconnect Is Nothing Then
                                Call WriteMon("Error", "Exception opening connection to the ENERGY database for consolidation.", "", 0, "HomeSeer", 0, True)
                                ' A missing connection ends the whole compaction run, not just
                                ' this device.
                                Exit Function
                            End If

                            SyncLock DBLock
                                Try
                                    'create a command object
                                    dbcommand = dbconnect.CreateCommand()
                                    'supply it the SQL and parameters to execute
                                    dbcommand.CommandText = tSB.ToString
                                    dbcommand.ExecuteNonQuery()


                                Catch ex As Exception
                                    ' An error on one device's batch is logged and the loop moves
                                    ' on to the next device.
                                    Call WriteMon("Error", "Exception adding record(s) to the ENERGY database(" & Erl.ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True)
                                Finally
                                    dbcommand.Dispose()
                                    dbconnect.Close()
                                    dbconnect.Dispose()
                                End Try
                            End SyncLock

                            b_proceed = False

                        End If
                    End If
                Next

            Catch ex As Exception
                Call WriteMon("Energy DB", "Compaction had an issue: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Exit Function
            End Try

            Call WriteMon("Energy DB", "Compaction of remaining data completed, rechecking database size...", "", 0, "HomeSeer", 0, True)

            'Check if the database is larger then it needs to be and if so condense the data again.
            ' A pass that removed no rows cannot make the file any smaller.
            If CountEnergyDetail() >= prevRows Then Exit Function
            GoTo CEDUStart

        End Function

        ''' <summary>
        ''' Rewrites readings whose start date was saved in a culture format into the invariant
        ''' yyyy-MM-dd HH:mm:ss form. It inserts new copies first and then deletes the originals by
        ''' ID.
        ''' </summary>
        Private Sub ReProcessEnergyDates()
            Dim b_done As Boolean
            Dim dt As DataTable
            Dim SQL As String
            Dim SQLB As StringBuilder
            Dim dbconnect As SQLiteConnection = Nothing
            Dim dbcommand As SQLiteCommand = Nothing
            Dim ref As DataRow
            Dim tcount As Integer = 0
            Dim strLineEnding As String = ""
            Dim b_proceed As Boolean = False
            Dim ColID As New Collection
            Dim ID As String

            ' b_done is set at the end of the first pass, so this loop body always runs exactly
            ' once.
            Do Until b_done
                'Find the records whose dates were saved in a culture format
                SQL = "SELECT ID, dvRef,Direction,Amount, cast(Amount_Start as nvarchar(10)) as Amount_Start, cast(Amount_End as nvarchar(10)) as Amount_End, Duration, Rate, UserCode" &
                    " FROM [EnergyData] WHERE " &
                    " cast(Amount_Start as nvarchar(10)) LIKE '%/%'"
                dt = ProcessSQL(SQL)

                If dt.Rows.Count > 0 Then
                    SQLB = New StringBuilder
                    SQLB.Append("BEGIN TRANSACTION;")

                    For Each ref In dt.Rows
                        'Pack the rows
                        If tcount Mod 100 = 0 Or tcount = 0 Then
                            SQLB.Append("INSERT INTO [EnergyData] ([dvRef],[Direction],[Amount],[Amount_Start],[Amount_End],[Duration],[Rate],[UserCode]) VALUES ")
                        End If

                        If InStr(ref("Amount_Start"), "/") <> 0 Then
                            b_proceed = True
                            ' The IDs collected here are the old rows. They are deleted only after
                            ' the new rows have been inserted.
                            ColID.Add(ref("ID"))

                            ' CDate reads the stored text using the current culture's date
                            ' settings. The new row is written with InvariantCulture numbers and
                            ' dates.
                            SQLB.Append("(" & ref("dvRef") & "," & Convert.ToString(ref("Direction"), System.Globalization.CultureInfo.InvariantCulture) & "," & Convert.ToString(ref("Amount"), System.Globalization.CultureInfo.InvariantCulture) & ",'" & CDate(ref("Amount_Start")).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(ref("Amount_End")).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'," & Convert.ToString(ref("Duration"), System.Globalization.CultureInfo.InvariantCulture) & "," & Convert.ToString(ref("Rate"), System.Globalization.CultureInfo.InvariantCulture) & "," & Convert.ToString(ref("UserCode"), System.Globalization.CultureInfo.InvariantCulture) & ")")
                        End If
                        tcount += 1

                        If tcount Mod 100 = 0 Or tcount = dt.Rows.Count Then
                            strLineEnding = ";"
                        Else
                            strLineEnding = ","
                        End If
                        SQLB.Append(strLineEnding)

                    Next
                    SQLB.Append("END TRANSACTION;")

                    If b_proceed Then
                        'Insert the data into the database table
                        dbconnect = GetConnectionADODB(DBOpenMode.ReadWrite)

                        'verify that the DBconnect is not null
                        If dbconnect Is Nothing Then
                            Call WriteMon("Error", "Exception opening connection to the ENERGY database for editing dates.", "", 0, "HomeSeer", 0, True)
                            Exit Sub
                        End If

                        SyncLock DBLock
                            Try
                                'create a command object
                                dbcommand = dbconnect.CreateCommand()
                                'supply it the SQL and parameters to execute
                                dbcommand.CommandText = SQLB.ToString
                                dbcommand.ExecuteNonQuery()
                            Catch ex As Exception
                                Call WriteMon("Error", "Exception editing record(s) in the ENERGY database(" & Erl.ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True)
                                Exit Sub
                            Finally
                                dbcommand.Dispose()
                                dbconnect.Close()
                                dbconnect.Dispose()
                            End Try
                        End SyncLock

                        ' The delete batch is built after the insert has run. The newly inserted
                        ' rows are never in ColID, so only the old copies are removed.
                        SQLB = New StringBuilder
                        SQLB.Append("BEGIN TRANSACTION;")
                        tcount = 0
                        For Each ID In ColID
                            'Pack the rows
                            If tcount Mod 100 = 0 Or tcount = 0 Then
                                ' Up to 100 IDs per DELETE statement. For example, 250 IDs give
                                ' statements of 100, 100 and 50.
                                SQLB.Append("DELETE FROM [EnergyData] WHERE ID IN(")
                            End If

                            SQLB.Append(ID)
                            tcount += 1

                            If tcount Mod 100 = 0 Or tcount = ColID.Count Then
                                strLineEnding = ");"
                            Else
                                strLineEnding = ","
                            End If
                            SQLB.Append(strLineEnding)
                        Next
                        SQLB.Append("END TRANSACTION;")

                        'Delete the old records
                        dbconnect = GetConnectionADODB(DBOpenMode.ReadWrite)

                        'verify that the DBconnect is not null
                        If dbconnect Is Nothing Then
                            Call WriteMon("Error", "Exception opening connection to the ENERGY database for deleting dates.", "", 0, "HomeSeer", 0, True)
                            Exit Sub
                        End If
                        SyncLock DBLock
                            Try
                                'create a command object
                                dbcommand = dbconnect.CreateCommand()
                                'supply it the SQL and parameters to execute
                                dbcommand.CommandText = SQLB.ToString
                                dbcommand.ExecuteNonQuery()
                            Catch ex As Exception
                                Call WriteMon("Error", "Exception deleting record(s) from the ENERGY database(" & Erl.ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True)
                            Finally
                                dbcommand.Dispose()
                                dbconnect.Close()
                                dbconnect.Dispose()
                            End Try
                        End SyncLock

                    End If
                End If
                b_done = True
            Loop

        End Sub

    End Class

End Namespace
