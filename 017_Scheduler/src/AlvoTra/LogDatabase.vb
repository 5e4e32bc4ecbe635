Imports System.Data
Imports System.Data.SQLite
Imports System.Text.RegularExpressions

Namespace AlvoTra

    ''' <summary>
    ''' The log history database (Global_Vars2.HSDBLog): every log entry that clsLogging flushes
    ''' (AddLogRecords) goes into the [Log] table of an SQLite file, and the log pages and the prune
    ''' job read, count and delete them (GetLogMatch, GetLog_Unique, GetLog_Date, DeleteLog).
    ''' Columns: ID, Log_DateTime (with milliseconds), Log_Time_Fraction (always 0, the time is kept
    ''' whole in Log_DateTime), Log_Type, Log_From, Log_Entry, Log_Priority, Log_ClassColor, ErrorCode.
    ''' </summary>
    Public Class LogDatabase

        ''' <summary>
        ''' One entry to be written by AddLogRecords.
        ''' </summary>
        Public Class clsAddLog
            Public Log_DateTime As Date
            Public Log_Type As String = ""
            Public Log_From As String = ""
            Public Log_Entry As String = ""
            Public Log_Priority As Integer
            Public Log_ClassColor As String = ""
            Public ErrorCode As Integer
        End Class

        ''' <summary>
        ''' Which column GetLog_Unique lists.
        ''' </summary>
        Public Enum enumGetLogUnique
            Log_Type = 1
            Log_From = 2
        End Enum

        Private Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
        Private ReadOnly mDBFileName As String
        Private ReadOnly DBLock As New Object

        ''' <summary>
        ''' Opens (and when needed creates) the log database in DBFile.
        ''' </summary>
        Public Sub New(ByVal DBFile As String)
            mDBFileName = DBFile
            Try
                Dim dir As String = IO.Path.GetDirectoryName(DBFile)
                If Not String.IsNullOrEmpty(dir) AndAlso Not IO.Directory.Exists(dir) Then IO.Directory.CreateDirectory(dir)
                Using conn As SQLiteConnection = Open()
                    Using cmd As New SQLiteCommand("CREATE TABLE IF NOT EXISTS [Log] (" &
                                                   "[ID] INTEGER PRIMARY KEY AUTOINCREMENT, [Log_DateTime] TEXT, [Log_Time_Fraction] INTEGER DEFAULT 0, " &
                                                   "[Log_Type] TEXT, [Log_From] TEXT, [Log_Entry] TEXT, [Log_Priority] INTEGER DEFAULT 0, " &
                                                   "[Log_ClassColor] TEXT, [ErrorCode] INTEGER DEFAULT 0);", conn)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As Exception
                WriteMon("Error", "Unable to open the log database " & DBFile & ": " & ex.Message, "", 0, "BravoBex", 0, True)
            End Try
        End Sub

        Private Function Open() As SQLiteConnection
            Dim conn As New SQLiteConnection
            conn.ConnectionString = "Data Source=" & mDBFileName & ";Version=3;"
            conn.Open()
            Return conn
        End Function

        ''' <summary>
        ''' The database file.
        ''' </summary>
        Public Function GetDB() As String
            Return mDBFileName
        End Function

        ''' <summary>
        ''' Writes the entries in one transaction; False when it failed (nothing is then written).
        ''' </summary>
        Public Function AddLogRecords(ByVal Records As List(Of clsAddLog)) As Boolean
            If Records Is Nothing OrElse Records.Count = 0 Then Return True
            SyncLock DBLock
                Try
                    Using conn As SQLiteConnection = Open()
                        Using trans As SQLiteTransaction = conn.BeginTransaction
                            Using cmd As SQLiteCommand = conn.CreateCommand
                                cmd.Transaction = trans
                                cmd.CommandText = "INSERT INTO [Log] ([Log_DateTime],[Log_Time_Fraction],[Log_Type],[Log_From],[Log_Entry],[Log_Priority],[Log_ClassColor],[ErrorCode]) " &
                                                  "VALUES (@dt,0,@type,@from,@entry,@pri,@color,@err);"
                                For Each r As clsAddLog In Records
                                    If r Is Nothing Then Continue For
                                    cmd.Parameters.Clear()
                                    cmd.Parameters.AddWithValue("@dt", r.Log_DateTime.ToString(DateFormat, Globalization.CultureInfo.InvariantCulture))
                                    cmd.Parameters.AddWithValue("@type", If(r.Log_Type, ""))
                                    cmd.Parameters.AddWithValue("@from", If(r.Log_From, ""))
                                    cmd.Parameters.AddWithValue("@entry", If(r.Log_Entry, ""))
                                    cmd.Parameters.AddWithValue("@pri", r.Log_Priority)
                                    cmd.Parameters.AddWithValue("@color", If(r.Log_ClassColor, ""))
                                    cmd.Parameters.AddWithValue("@err", r.ErrorCode)
                                    cmd.ExecuteNonQuery()
                                Next
                            End Using
                            trans.Commit()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Deletes every entry older than OlderThan; False on failure.
        ''' </summary>
        Public Function DeleteLog(ByVal OlderThan As Date) As Boolean
            SyncLock DBLock
                Try
                    Using conn As SQLiteConnection = Open()
                        Using cmd As New SQLiteCommand("DELETE FROM [Log] WHERE [Log_DateTime] < @dt;", conn)
                            cmd.Parameters.AddWithValue("@dt", OlderThan.ToString(DateFormat, Globalization.CultureInfo.InvariantCulture))
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    WriteMon("Error", "Unable to delete from the log database: " & ex.Message, "", 0, "BravoBex", 0, True)
                    Return False
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Gives the space of deleted entries back to the file system.
        ''' </summary>
        Public Sub VacuumLogDB()
            SyncLock DBLock
                Using conn As SQLiteConnection = Open()
                    Using cmd As New SQLiteCommand("VACUUM;", conn)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            End SyncLock
        End Sub

        ''' <summary>
        ''' The ID of the newest entry, 0 when the log is empty or cannot be read.
        ''' </summary>
        Public Function GetLogLastID() As Integer
            Try
                Using conn As SQLiteConnection = Open()
                    Using cmd As New SQLiteCommand("SELECT IFNULL(MAX([ID]),0) FROM [Log];", conn)
                        Return Convert.ToInt32(cmd.ExecuteScalar)
                    End Using
                End Using
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' The time of the oldest (First) or newest entry; Now when the log is empty.
        ''' </summary>
        Public Function GetLog_Date(ByVal First As Boolean) As Date
            Using conn As SQLiteConnection = Open()
                Using cmd As New SQLiteCommand("SELECT " & If(First, "MIN", "MAX") & "([Log_DateTime]) FROM [Log];", conn)
                    Dim o As Object = cmd.ExecuteScalar
                    If o Is Nothing OrElse IsDBNull(o) Then Return Now
                    Return ParseDate(o)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' The distinct values of the log type or log source column, in name order.
        ''' </summary>
        Public Function GetLog_Unique(ByVal Which As enumGetLogUnique) As String()
            Dim col As String = If(Which = enumGetLogUnique.Log_From, "[Log_From]", "[Log_Type]")
            Dim l As New List(Of String)
            Using conn As SQLiteConnection = Open()
                Using cmd As New SQLiteCommand("SELECT DISTINCT " & col & " FROM [Log] ORDER BY " & col & ";", conn)
                    Using dr As SQLiteDataReader = cmd.ExecuteReader
                        While dr.Read
                            If Not dr.IsDBNull(0) Then l.Add(dr.GetValue(0).ToString)
                        End While
                    End Using
                End Using
            End Using
            Return l.ToArray
        End Function

        ''' <summary>
        ''' The entries that match every filter given, as table "Log" of a DataSet (or, with
        ''' CountOnly, one row with column "Total"). An ID of -1, a priority of -1, an error code of
        ''' -1, an empty text and NumEntries -1 mean "no limit". ShowNoPri keeps entries without a
        ''' priority (0) when a priority range is given. With EntryRegex, EntryText is a regular
        ''' expression. Reverse lists the newest first. Nothing on error.
        ''' </summary>
        Public Function GetLogMatch(ByVal FirstID As Integer, ByVal LastID As Integer, ByVal DateStart As Date, ByVal DateEnd As Date,
                                    ByVal LogType As String, ByVal LogFrom As String, ByVal PriorityLo As Integer, ByVal PriorityHi As Integer,
                                    ByVal ShowNoPri As Boolean, ByVal ErrorCode As Integer, ByVal LogClassColor As String,
                                    ByVal EntryText As String, ByVal EntryRegex As Boolean, ByVal NumEntries As Integer,
                                    ByVal CountOnly As Boolean, ByVal Reverse As Boolean) As DataSet
            Try
                Dim where As New List(Of String)
                Dim cmd As New SQLiteCommand
                If FirstID >= 0 Then where.Add("[ID] >= @first") : cmd.Parameters.AddWithValue("@first", FirstID)
                If LastID >= 0 Then where.Add("[ID] <= @last") : cmd.Parameters.AddWithValue("@last", LastID)
                If DateStart > Date.MinValue Then where.Add("[Log_DateTime] >= @ds") : cmd.Parameters.AddWithValue("@ds", DateStart.ToString(DateFormat, Globalization.CultureInfo.InvariantCulture))
                If DateEnd > Date.MinValue AndAlso DateEnd < Date.MaxValue Then where.Add("[Log_DateTime] <= @de") : cmd.Parameters.AddWithValue("@de", DateEnd.ToString(DateFormat, Globalization.CultureInfo.InvariantCulture))
                If Not String.IsNullOrEmpty(LogType) Then where.Add("[Log_Type] = @type") : cmd.Parameters.AddWithValue("@type", LogType)
                If Not String.IsNullOrEmpty(LogFrom) Then where.Add("[Log_From] = @from") : cmd.Parameters.AddWithValue("@from", LogFrom)
                If Not String.IsNullOrEmpty(LogClassColor) Then where.Add("[Log_ClassColor] = @color") : cmd.Parameters.AddWithValue("@color", LogClassColor)
                If PriorityLo >= 0 OrElse PriorityHi >= 0 Then
                    Dim pr As String = "([Log_Priority] >= @plo AND [Log_Priority] <= @phi)"
                    cmd.Parameters.AddWithValue("@plo", If(PriorityLo >= 0, PriorityLo, Integer.MinValue))
                    cmd.Parameters.AddWithValue("@phi", If(PriorityHi >= 0, PriorityHi, Integer.MaxValue))
                    If ShowNoPri Then pr = "(" & pr & " OR [Log_Priority] = 0)"
                    where.Add(pr)
                End If
                If ErrorCode >= 0 Then where.Add("[ErrorCode] = @err") : cmd.Parameters.AddWithValue("@err", ErrorCode)
                Dim textFilter As Boolean = Not String.IsNullOrEmpty(EntryText)
                If textFilter AndAlso Not EntryRegex Then where.Add("[Log_Entry] LIKE @text") : cmd.Parameters.AddWithValue("@text", "%" & EntryText & "%")

                Dim sql As String = "SELECT * FROM [Log]"
                If where.Count > 0 Then sql &= " WHERE " & String.Join(" AND ", where)
                sql &= " ORDER BY [ID]" & If(Reverse, " DESC", "") & ";"
                cmd.CommandText = sql

                Dim rows As New DataTable("Log")
                Using conn As SQLiteConnection = Open()
                    cmd.Connection = conn
                    Using da As New SQLiteDataAdapter(cmd)
                        da.Fill(rows)
                    End Using
                End Using
                cmd.Dispose()

                If textFilter AndAlso EntryRegex Then
                    Dim rx As New Regex(EntryText, RegexOptions.IgnoreCase)
                    For i As Integer = rows.Rows.Count - 1 To 0 Step -1
                        If Not rx.IsMatch(rows.Rows(i).Item("Log_Entry").ToString) Then rows.Rows.RemoveAt(i)
                    Next
                End If
                If NumEntries >= 0 Then
                    While rows.Rows.Count > NumEntries
                        rows.Rows.RemoveAt(rows.Rows.Count - 1)
                    End While
                End If

                Dim ds As New DataSet
                If CountOnly Then
                    Dim t As New DataTable("Log")
                    t.Columns.Add("Total", GetType(Integer))
                    t.Rows.Add(rows.Rows.Count)
                    ds.Tables.Add(t)
                Else
                    ' Log_DateTime stays in its stored text form (ISO order with milliseconds),
                    ' which CDate and Convert.ToDateTime read back exactly.
                    ds.Tables.Add(rows)
                End If
                Return ds
            Catch ex As Exception
                WriteMon("Error", "Exception reading the log database: " & ex.Message, "", 0, "BravoBex", 0, True)
                Return Nothing
            End Try
        End Function

        Private Shared Function ParseDate(ByVal o As Object) As Date
            If TypeOf o Is Date Then Return CDate(o)
            Dim d As Date
            If Date.TryParseExact(o.ToString, DateFormat, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
            If Date.TryParse(o.ToString, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
            Return Date.MinValue
        End Function

    End Class

End Namespace
