' Reads and maintains the SQLite energy store behind the device graphs. GetGraphStats and
' GetGraphStat turn eGraphStat values into date windows, sum Amount and Amount * Rate from
' EnergyData over each window, and return rounded usage and cost, extrapolating the projected
' stats from the rate seen so far. GetLinkedGraphData loads the GraphData rows linked to a primary
' graph, ProcessSQL runs a caller-supplied statement, ClearEnergyData empties the Energy and
' EnergyData tables, and MyRegEx supplies a REGEXP function for queries. Each public method opens
' its own connection through GetConnectionADODB, returns early when none is obtained, and closes
' and disposes it in its Finally block. GetGraphStat, GetLinkedGraphData, ProcessSQL and
' ClearEnergyData hold DBLock for the whole call, and most failures are logged through WriteMon
' and turned into zero or partial results.
Imports System.Data.SQLite
Imports System.Globalization
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Scheduler.clsJSONTask

Namespace AlvoTra
Partial Class EnergyDatabase

    'Results types used when loading DeviceGraph Data
    Enum eGraphStat
        ''' <summary>
        ''' The numeric value of each member is written into the UNION query by GetGraphStats as the
        ''' stat column and matched back when the rows are read, so reordering members changes those
        ''' codes.
        ''' </summary>
        LastHour   'Last Hour (a rolling hour)
        Today      'Today or Planned Day
        Yesterday  'Yesterday
        Month      'Last Month (31 days)
        ThisMonth  'This Month or Planned Month
        LastMonth  'Last Month (Calendar)
        ThisYear   'This Year
        ProjectedDay
        ProjectedMonth
        Current    'Current Value
        MultipleStats

    End Enum

    ''' <summary>
    ''' Groups three data adapters with the DataSet they fill so they can be passed around as one
    ''' object.
    ''' </summary>
    Class DSDAObjects
        Public DA1 As SQLiteDataAdapter
        Public DA2 As SQLiteDataAdapter
        Public DA3 As SQLiteDataAdapter
        Public DS As DataSet
    End Class

    ''' <summary>
    ''' Explicit values give the three outcomes fixed numeric codes.
    ''' </summary>
    Enum enumExistsDB
        Yes = 0
        No = 1
        Error_Occurred = 2
    End Enum

    ''' <summary>
    ''' Custom REGEXP SQLite Function.  The function must be manually registered on the SQLiteConnection object before it can be used (db.RegisterFunction(GetType(MyRegEx)))
    ''' Use RegEx() in SQL to define the Regular Expression to match
    ''' </summary>
    <SQLiteFunction(Name:="REGEXP", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class MyRegEx
        Inherits SQLiteFunction

        ''' <summary>
        ''' SQLite rewrites "X REGEXP Y" as a call to regexp(Y, X), so args(0) is the pattern and
        ''' args(1) is the text tested; the Boolean result becomes the match result in SQL.
        ''' </summary>
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return System.Text.RegularExpressions.Regex.IsMatch(Convert.ToString(args(1)), Convert.ToString(args(0)))
        End Function
    End Class

    'Maintains the current state of a DB connection
    'Does not force DB disconnect when set back to Unknown, just a reminder of state
    Public Enum DBOpenMode
        Unknown     'State Not Known
        Read        'Opened for Read only
        ReadWrite   'Opened for Read and Write
        Exclusive   'Opened as Exclusive, ReadWrite access
    End Enum

    'Keeps only the numeric device references of a comma separated list
    Private Shared Function SafeRefList(ByVal dvRefs As String) As String
        ' Each comma-separated part is trimmed and kept only if it parses as an Integer and is
        ' re-emitted in normalised form, so "12, abc, +7" becomes "12,7"; with no numeric parts
        ' the result is empty and the IN list matches no rows.
        Dim refList As New List(Of String)
        Dim refNum As Integer
        For Each part As String In dvRefs.Split(","c)
            If Integer.TryParse(part.Trim, refNum) Then refList.Add(refNum.ToString)
        Next
        Return String.Join(",", refList)
    End Function

    'Get stats for DeviceGraphs
    Public Function GetGraphStats(ByVal stats As List(Of eGraphStat), Optional dvRefs As String = "", Optional Month As Integer = 1) As String(,)

        Dim SELECTSQL As String
        Dim dbConn As SQLiteConnection = Nothing
        Dim cmd_read As SQLiteCommand = Nothing
        Dim r_read As SQLiteDataReader = Nothing
        ' Five rows of usage and cost, indexed by Cntr in the order rows are read; a sixth stat
        ' overflows the array, the outer Catch logs it and row 0 is reset to zero.
        Dim GraphStats(4, 1) As String
        Dim FromDate, ToDate As Date
        Dim FromDateDB, ToDateDB As String
        Dim Usage, ProjectedUsage As Double
        Dim Cost, ProjectedCost As Single
        Dim ProjectedUsageSecond As Single = 0
        Dim ProjectedCostSecond As Single = 0
        Dim ProjectHours As Integer = 0
        Dim TimeElapsed As Integer = 0
        Dim stat As eGraphStat
        Dim Cntr As Integer = 0

        ' The current culture's date and time patterns format StartDate and EndDate in the query,
        ' and the projection later converts those strings back to dates under the same culture.
        Dim dis As New Globalization.CultureInfo(Globalization.CultureInfo.CurrentCulture.Name)
        Dim shortDatePattern As String = dis.DateTimeFormat.ShortDatePattern
        Dim longTimePattern As String = dis.DateTimeFormat.LongTimePattern

        Try
            'Open Connection
            dbConn = GetConnectionADODB(DBOpenMode.Read)
            ' Returns Nothing rather than an array, so callers must check for it; the Finally
            ' block still runs but has nothing to dispose.
            If dbConn Is Nothing Then Return Nothing

            SELECTSQL = ""

            ' Captured once so every stat window and the projection share the same instant.
            Dim Now As Date = System.DateTime.Now
            FromDate = Now
            ' Truncates to the start of the current hour: 14:37:52 becomes 14:00:00, with any
            ' milliseconds dropped later by the "yyyy-MM-dd HH:mm:ss" formatting.
            FromDate = DateAdd(DateInterval.Second, (FromDate.Second * -1), FromDate)
            FromDate = DateAdd(DateInterval.Minute, (FromDate.Minute * -1), FromDate)
            Dim FromDateMin As Date = FromDate

            For Each stat In stats

                ' Every stat restarts from the hour mark, since the cases below modify FromDate in
                ' place.
                FromDate = FromDateMin

                Select Case stat

                    Case eGraphStat.LastHour
                        ' At 14:00 the window is 13:00:00 to 13:59:59, the last completed clock
                        ' hour.
                        ToDate = DateAdd(DateInterval.Second, -1, FromDate)
                        FromDate = DateAdd(DateInterval.Hour, -1, FromDate)

                    Case eGraphStat.Today, eGraphStat.ProjectedDay
                        ' Moving back by the hour count reaches midnight, so the window is
                        ' 00:00:00 to 23:59:59 of today.
                        FromDate = DateAdd(DateInterval.Hour, FromDate.Hour * -1, FromDate)
                        ToDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Day, 1, FromDate))

                    Case eGraphStat.Yesterday
                        ' Midnight of today moved back one day gives 00:00:00 to 23:59:59 of
                        ' yesterday.
                        FromDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Hour, FromDate.Hour * -1, FromDate))
                        ToDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Day, 1, FromDate))

                    Case eGraphStat.ThisMonth, eGraphStat.ProjectedMonth
                        ' Subtracting the day number lands on the last day of the previous month
                        ' at the same hour: 15 March 14:00 gives 28 February 14:00 in a non-leap
                        ' year and ToDate 28 March 13:59:59.
                        FromDate = DateAdd(DateInterval.Day, FromDate.Day * -1, FromDate)
                        ToDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Month, 1, FromDate))

                    Case eGraphStat.LastMonth
                        ' From 15 March 14:00 this yields 28 February 14:00, then 28 January
                        ' 14:00, with ToDate 28 February 13:59:59.
                        FromDate = DateAdd(DateInterval.Day, FromDate.Day * -1, FromDate)
                        FromDate = DateAdd(DateInterval.Month, -1, FromDate)
                        ToDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Month, 1, FromDate))

                    Case eGraphStat.ThisYear
                        ' A fresh Date at 1 January 00:00:00, with ToDate 31 December 23:59:59.
                        FromDate = New Date(FromDate.Year, 1, 1)
                        ToDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Year, 1, FromDate))

                End Select

                ' The sortable layout is needed because Amount_Start and Amount_End are compared
                ' as text, which orders correctly only for values stored in this same layout.
                FromDateDB = FromDate.ToString("yyyy-MM-dd HH:mm:ss")
                ToDateDB = ToDate.ToString("yyyy-MM-dd HH:mm:ss")

                ' Each stat becomes one aggregate SELECT carrying its code and display dates as
                ' literal columns; an aggregate returns one row even when nothing matches, with
                ' NULL sums.
                SELECTSQL = SELECTSQL & "SELECT " & CInt(stat) & " as stat, '" & FromDate.ToString(shortDatePattern & " " & longTimePattern) &
                "' as StartDate, '" & ToDate.ToString(shortDatePattern & " " & longTimePattern) &
                "' as EndDate, Sum(Amount) as Usage, Sum(Amount * Rate) as Cost FROM EnergyData WHERE Amount_Start >= '" & FromDateDB & "' AND Amount_End <= '" & ToDateDB & "' "

                ' An empty dvRefs leaves out the device filter, so usage for all devices is
                ' summed.
                If dvRefs <> "" Then
                    SELECTSQL = SELECTSQL & "AND dvRef IN (" & SafeRefList(dvRefs) & ") "
                End If

                ' Every branch ends with "UNION ALL " so the statements chain; the trailing one is
                ' cut afterwards.
                SELECTSQL = SELECTSQL & "UNION ALL "

            Next

            ' Removes the final "UNION ALL ", exactly 10 characters; with an empty stats list the
            ' string is empty, Substring throws, and the outer Catch logs and zeroes row 0.
            SELECTSQL = SELECTSQL.Substring(0, SELECTSQL.Length - 10)

            cmd_read = dbConn.CreateCommand
            cmd_read.CommandText = SELECTSQL
            r_read = cmd_read.ExecuteReader()

            If r_read.HasRows Then
                While r_read.Read
                    ' NULL sums from windows without data become 0 before rounding or projecting.
                    Usage = IIf(IsDBNull(r_read("Usage")), 0, r_read("Usage"))
                    Cost = IIf(IsDBNull(r_read("Cost")), 0, r_read("Cost"))

                    Select Case r_read("stat")

                        ' Usage so far is divided by minutes elapsed since StartDate and the
                        ' per-minute rate is applied to the minutes left until EndDate:
                        ' ProjectedDay at 12:00 with 6 used gives 720 minutes each side and about
                        ' 12; no elapsed time gives zero.
                        Case eGraphStat.ProjectedDay, eGraphStat.ProjectedMonth
                            Try
                                'get current usage
                                TimeElapsed = DateDiff(DateInterval.Minute, r_read("StartDate"), Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                                If TimeElapsed > 0 Then
                                    ProjectedUsageSecond = Usage / TimeElapsed
                                    ProjectedCostSecond = Cost / TimeElapsed

                                    ProjectHours = DateDiff(DateInterval.Minute, Now, r_read("EndDate"), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                                    Usage = Math.Round(Usage + (ProjectedUsageSecond * ProjectHours), 1)
                                    Cost = Math.Round(Cost + (ProjectedCostSecond * ProjectHours), 2)
                                Else
                                    Usage = 0.0
                                    Cost = 0.0
                                End If
                            Catch ex As Exception
                                ' A conversion or arithmetic failure in the projection is logged
                                ' and the stat reported as zero.
                                WriteMon("Error", "Failed to process Energy GraphData Stat : " & ex.Message, "", 0, "HomeSeer", 0, True)
                                Usage = 0.0
                                Cost = 0.0
                            End Try
                        Case Else
                            Try
                                ' Usage keeps one decimal place and cost two.
                                Usage = Math.Round(Usage, 1)
                                Cost = Math.Round(Cost, 2)
                            Catch ex As Exception
                                Dim msg As String = ex.Message
                                Usage = 0.0
                                Cost = 0.0
                            End Try
                    End Select

                    ' Values are stored as strings through implicit conversion.
                    GraphStats(Cntr, 0) = Usage
                    GraphStats(Cntr, 1) = Cost
                    Cntr = Cntr + 1
                End While
                r_read.Close()
            Else
                ' Without rows only row 0 is set; the remaining cells stay Nothing.
                GraphStats(0, 0) = 0
                GraphStats(0, 1) = 0
                r_read.Close()
            End If
        Catch ex As Exception
            WriteMon("Error", "Failed to retrieve Energy GraphData Stat : " & ex.Message, "", 0, "HomeSeer", 0, True)
            GraphStats(0, 0) = 0
            GraphStats(0, 1) = 0
        Finally
            ' Disposal runs on every path, including the early Return when no connection was
            ' opened.
            If cmd_read IsNot Nothing Then cmd_read.Dispose()
            If dbConn IsNot Nothing Then
                dbConn.Close()
                dbConn.Dispose()
            End If
        End Try

        Return GraphStats
    End Function


    'Get stats for DeviceGraphs
    'Returns Usage and Cost
    Public Function GetGraphStat(ByVal stat As eGraphStat, Optional dvRefs As String = "", Optional Month As Integer = 1) As SortedList(Of Double, Single)

        Dim SELECTSQL As String
        Dim dbConn As SQLiteConnection = Nothing
        Dim cmd_read As SQLiteCommand = Nothing
        Dim r_read As SQLiteDataReader = Nothing
        ' Keyed by usage with cost as the value; the single aggregate row normally gives one
        ' entry.
        Dim GraphStat As New SortedList(Of Double, Single)
        Dim FromDate, ToDate As Date
        Dim FromDateDB, ToDateDB As String
        Dim Usage As Double
        Dim Cost As Single
        Dim ProjectedUsage As Single = 0
        Dim ProjectedCost As Single = 0
        Dim ProjectHours As Integer = 0
        Dim TimeElapsed As Integer = 0
        Dim curYear As Date

        curYear = System.DateTime.Now
        curYear.ToString("yyyy")

        Dim dis As New Globalization.CultureInfo(Globalization.CultureInfo.CurrentCulture.Name)
        Dim shortDatePattern As String = dis.DateTimeFormat.ShortDatePattern
        Dim longTimePattern As String = dis.DateTimeFormat.LongTimePattern

        ' Serialises this call with the other DBLock methods; the early Return and the final
        ' Return both release the lock.
        SyncLock DBLock
            'Open Connection
            dbConn = GetConnectionADODB(DBOpenMode.Read)
            If dbConn Is Nothing Then Return Nothing

            Try
                Select Case stat
                    Case eGraphStat.LastHour
                        Dim Now As Date = System.DateTime.Now
                        ' Formatting and converting back drops milliseconds; the window is the
                        ' rolling 60 minutes ending now, so 14:37:52 gives 13:37:52 to 14:37:52.
                        FromDate = Now.ToString(shortDatePattern & " " & longTimePattern)
                        ToDate = FromDate
                        FromDate = DateAdd(DateInterval.Minute, -60, FromDate)

                    Case eGraphStat.Today, eGraphStat.ProjectedDay
                        Dim Now As Date = System.DateTime.Now
                        ' Only the date pattern is used, so the conversion back yields midnight
                        ' and the window is 00:00:00 to 23:59:59 of today.
                        FromDate = Now.ToString(shortDatePattern)
                        ToDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Day, 1, FromDate))

                    Case eGraphStat.Yesterday
                        Dim Now As Date = System.DateTime.Now
                        FromDate = Now.ToString(shortDatePattern)
                        FromDate = DateAdd(DateInterval.Day, -1, FromDate)
                        ToDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Day, 1, FromDate))

                    Case eGraphStat.ThisMonth, eGraphStat.ProjectedMonth
                        Dim Now As Date = System.DateTime.Now
                        FromDate = Now
                        ' No hour truncation here: 15 March 14:37:52 gives 28 February 14:37:52
                        ' and ToDate 28 March 14:37:51.
                        FromDate = DateAdd(DateInterval.Day, FromDate.Day * -1, FromDate)
                        ToDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Month, 1, FromDate))

                    Case eGraphStat.LastMonth
                        Dim Now As Date = System.DateTime.Now
                        FromDate = Now
                        FromDate = DateAdd(DateInterval.Day, FromDate.Day * -1, FromDate)
                        FromDate = DateAdd(DateInterval.Month, -1, FromDate)
                        ToDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Month, 1, FromDate))

                    Case eGraphStat.ThisYear
                        Dim Now As Date = System.DateTime.Now
                        ' Two steps reach 1 January: 15 March less 2 months is 15 January, less 14
                        ' days is 1 January.
                        FromDate = Now.Date
                        FromDate = DateAdd(DateInterval.Month, (FromDate.Month - 1) * -1, FromDate)
                        FromDate = DateAdd(DateInterval.Day, (FromDate.Day - 1) * -1, FromDate)
                        ToDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Year, 1, FromDate))

                End Select

                FromDateDB = FromDate.ToString("yyyy-MM-dd HH:mm:ss")
                ToDateDB = ToDate.ToString("yyyy-MM-dd HH:mm:ss")

                ' One aggregate query, so one row is read even when no record matches.
                SELECTSQL = "SELECT Sum(Amount) as Usage, Sum(Amount * Rate) as Cost FROM EnergyData WHERE Amount_Start >= '" & FromDateDB & "' AND Amount_End <= '" & ToDateDB & "'"
                If dvRefs <> "" Then SELECTSQL = SELECTSQL & " AND dvRef IN (" & SafeRefList(dvRefs) & ")"

                cmd_read = dbConn.CreateCommand
                cmd_read.CommandText = SELECTSQL
                r_read = cmd_read.ExecuteReader()

                If r_read.HasRows Then
                    While r_read.Read
                        Select Case stat

                            Case eGraphStat.ProjectedDay, eGraphStat.ProjectedMonth

                                Try
                                    'get current usage
                                    TimeElapsed = DateDiff(DateInterval.Second, FromDate, System.DateTime.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                                    ProjectedUsage = r_read("Usage") / TimeElapsed
                                    ProjectedCost = r_read("Cost") / TimeElapsed

                                    ProjectHours = DateDiff(DateInterval.Second, System.DateTime.Now, ToDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                                    Usage = Math.Round(r_read("Usage") + (ProjectedUsage * ProjectHours), 1)
                                    Cost = Math.Round(r_read("Cost") + (ProjectedCost * ProjectHours), 2)

                                Catch ex As Exception
                                    WriteMon("Error", "Failed to process Energy GraphData Stat : " & ex.Message, "", 0, "HomeSeer", 0, True)
                                    Usage = 0.0
                                    Cost = 0.0
                                End Try
                            Case Else
                                Try
                                    ' A NULL sum makes Math.Round throw, and the empty Catch
                                    ' leaves Usage and Cost at their initial zero.
                                    Usage = Math.Round(r_read("Usage"), 1)
                                    Cost = Math.Round(r_read("Cost"), 2)
                                Catch ex As Exception
                                End Try
                        End Select
                        GraphStat.Add(Usage, Cost)
                    End While
                    r_read.Close()
                Else
                    ' Ensures the caller gets a 0,0 entry when the reader has no rows.
                    GraphStat.Add(0, 0)
                    r_read.Close()
                End If
            Catch ex As Exception
                WriteMon("Error", "Failed to retrieve Energy GraphData Stat : " & ex.Message, "", 0, "HomeSeer", 0, True)
                GraphStat.Add(0, 0)
            Finally
                cmd_read.Dispose()
                dbConn.Close()
                dbConn.Dispose()
            End Try

            Return GraphStat
        End SyncLock
    End Function

    Public Function GetLinkedGraphData(ID As Integer) As List(Of EnergyAPIModule.EnergyGraphData)
        Dim SELECTSQL As String
        Dim dbConn As SQLiteConnection = Nothing
        Dim cmd_read As SQLiteCommand = Nothing
        Dim r_read As SQLiteDataReader = Nothing
        Dim GraphData As New List(Of EnergyAPIModule.EnergyGraphData)
        Dim objGraph As EnergyAPIModule.EnergyGraphData
        Dim tmpString As String = ""
        SyncLock DBLock
            'Open Connection
            dbConn = GetConnectionADODB(DBOpenMode.Read)
            If dbConn Is Nothing Then Return Nothing

            Try
                ' Returns the full GraphData rows of every graph listed as linked to the given
                ' primary ID in LinkedGraphs; ID is an Integer, so only a number enters the SQL.
                SELECTSQL = "SELECT GraphData.* FROM GraphData " &
                            "INNER JOIN LinkedGraphs ON LinkedGraphs.LinkedID = GraphData.ID " &
                            "WHERE LinkedGraphs.PrimaryID = " & ID

                cmd_read = dbConn.CreateCommand
                cmd_read.CommandText = SELECTSQL
                r_read = cmd_read.ExecuteReader()

                If r_read.HasRows Then
                    While r_read.Read
                        objGraph = New EnergyAPIModule.EnergyGraphData

                        objGraph.ID = r_read("ID")
                        objGraph.Name = r_read("Name")
                        objGraph.Type = r_read("Type")
                        objGraph.Interval = r_read("Interval")
                        ' Columns 4 and 5 are read by position, so the GraphData column order must
                        ' keep the start and end dates there; an empty value leaves the property
                        ' at its default.
                        tmpString = r_read.GetString(4).ToString
                        If tmpString <> "" Then objGraph.StartDate = tmpString
                        tmpString = r_read.GetString(5).ToString
                        If tmpString <> "" Then objGraph.EndDate = tmpString
                        objGraph.GoBack = r_read("GoBack")
                        objGraph.gbInterval = r_read("gbInterval")
                        objGraph.Timespan = r_read("Timespan")
                        objGraph.tsInterval = r_read("tsInterval")
                        objGraph.FirstOf = r_read("FirstOf")
                        objGraph.DynamicCalc = r_read("DynamicCalc")
                        objGraph.dvRefs = r_read("dvRefs")
                        objGraph.Width = r_read("Width")
                        objGraph.Height = r_read("Height")
                        objGraph.MobileWidth = r_read("MobileWidth")
                        objGraph.MobileHeight = r_read("MobileHeight")
                        objGraph.DefaultGraph = r_read("DefaultGraph")
                        objGraph.YAxis = r_read("YAxis")
                        ' If any field fails to convert, the Catch logs it and the returned list
                        ' keeps only the graphs read before the failure.
                        GraphData.Add(objGraph)
                    End While
                    r_read.Close()
                Else
                    r_read.Close()
                End If
            Catch ex As Exception
                WriteMon("Error", "Failed to retrieve Energy GraphData : " & ex.Message, "", 0, "HomeSeer", 0, True)
            Finally
                cmd_read.Dispose()
                dbConn.Close()
                dbConn.Dispose()
            End Try

            Return GraphData
        End SyncLock
    End Function

    Public Function ProcessSQL(SQL As String) As DataTable
        Dim dTable As New DataTable
        Dim r1 As SQLiteDataReader = Nothing
        Dim dbConn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        SyncLock DBLock
            Try
                ' Opened ReadWrite because the statement may change data.
                dbConn = GetConnectionADODB(DBOpenMode.ReadWrite)
                If dbConn Is Nothing Then Return Nothing
                cmd = dbConn.CreateCommand
                ' The comparison ignores case, so "SELECT" in any case returns rows. Any
                ' statement containing it, even inside another statement, goes through the reader.
                If InStr(1, SQL, "SELECT", CompareMethod.Text) > 0 Then
                    cmd.CommandText = SQL
                    r1 = cmd.ExecuteReader()
                    ' Load consumes the reader into the table; statements run through the
                    ' non-query path return an empty table.
                    dTable.Load(r1)
                    r1.Close()
                Else
                    cmd.CommandText = SQL
                    cmd.ExecuteNonQuery()
                End If
            Catch ex As Exception
                ' The failing SQL text is included in the log; the DataTable is still returned
                ' rather than Nothing.
                WriteMon("Error", "Failed to process SQL : " & ex.Message & " : " & SQL, "", 0, "HomeSeer", 0, True)
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                If dbConn IsNot Nothing Then
                    dbConn.Close()
                    dbConn.Dispose()
                End If
            End Try
            Return dTable
        End SyncLock
    End Function

    Public Sub ClearEnergyData()
        Dim dTable As New DataTable
        Dim dbconn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim SQL As String
        SyncLock DBLock
            Try
                dbconn = GetConnectionADODB(DBOpenMode.ReadWrite)
                If dbconn Is Nothing Then Exit Sub
                ' Both deletes run inside this transaction, so a failure before Commit leaves
                ' neither delete committed.
                Dim txn = dbconn.BeginTransaction
                SQL = "DELETE FROM Energy"
                cmd = dbconn.CreateCommand
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()

                SQL = "DELETE FROM EnergyData"
                ' The replacement command runs on the same connection, so it falls within the same
                ' SQLite transaction.
                cmd.Dispose()
                cmd = dbconn.CreateCommand
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()
                txn.Commit()

            Catch ex As Exception
                WriteMon("Error", "Failed to delete records from Energy Database : " & ex.Message, "", 0, "HomeSeer", 0, True)
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                If dbconn IsNot Nothing Then
                    dbconn.Close()
                    dbconn.Dispose()
                End If
            End Try
        End SyncLock
    End Sub

End Class
End Namespace
