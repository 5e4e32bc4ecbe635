' Reads stored energy readings and saves and loads graph definitions, graph data settings and
' graph links in a SQLite database. Every method takes DBLock for its whole database work, opens
' its own connection through GetConnectionADODB in read or read-write mode, and closes and
' disposes it in Finally, so no connection is shared between calls. SQL text is built by
' concatenation; quotes inside text values are doubled, and dates are written and read as
' invariant "yyyy-MM-dd HH:mm:ss" text, whose fixed width makes text comparison follow time order.
' GetEnergyDataMatch_byDevice_Date builds a filtered query and hands it to GetEnergyDataUtil, the
' Save methods insert or update by ID and return the row ID, and SaveGraphLinks replaces a graph's
' link rows and sets its MultiLayered flag. Errors are logged through Global_Utils.WriteMon, not
' thrown.
Imports System.Data.SQLite
Imports HomeSeerAPI

Namespace AlvoTra
Friend Partial Class EnergyDatabase

    ''' <summary>
    ''' Each optional argument's default acts as a "no filter" marker, and each argument that
    ''' differs from its default adds one clause, with clauses joined by AND. dvRef may hold one
    ''' device reference or a comma-separated list.
    ''' </summary>
    Public Function GetEnergyDataMatch_byDevice_Date(Optional dvRef As String = "-1", Optional StartDate As Date = #1-1-1900#, Optional EndDate As Date = #12-31-2999#) As List(Of EnergyAPIModule.EnergyData)
        ' With all three defaults in place the method returns an empty list without touching the
        ' database, so a call with no filter never reads the whole table.
        If StartDate = #1-1-1900# And EndDate = #12-31-2999# And dvRef = "-1" Then  'no filter given

            Return New List(Of EnergyAPIModule.EnergyData)

        End If
        Dim sq1 As String = ""
        Dim s_Header As String = "SELECT * from [EnergyData]"
        Dim s_where As String = ""

        ' The start filter keeps rows whose Amount_Start is at or after StartDate; the first
        ' clause added opens with WHERE and every later one with AND.
        If StartDate <> #1-1-1900# Then
            If Global_Utils.StringIsNullOrEmpty(s_where) Then
                s_where = " WHERE "
            Else
                s_where = s_where & " AND "
            End If
            s_where += "[Amount_Start] >= '" & StartDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
        End If
        ' The end filter tests Amount_End rather than Amount_Start, so with both dates given a row
        ' must lie wholly inside the range to be returned.
        If EndDate <> #12-31-2999# Then
            If Global_Utils.StringIsNullOrEmpty(s_where) Then
                s_where = " WHERE "
            Else
                s_where = s_where & " AND "
            End If
            s_where += "[Amount_End] <= '" & EndDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
        End If

        Dim d_Ref As Double
        ' The device filter applies when dvRef is not a single number, such as "12,34", or is a
        ' number above -1. For example "-1" and "-2" parse and are skipped, "5" is applied, and a
        ' list that fails to parse is applied.
        If Not Double.TryParse(dvRef, d_Ref) OrElse d_Ref > -1 Then
            If Global_Utils.StringIsNullOrEmpty(s_where) Then
                s_where = " WHERE "
            Else
                s_where = s_where & " AND "
            End If
            Dim s_Refs As New List(Of String)
            ' The text is split on commas, and each piece is trimmed and kept only if it parses as
            ' an integer, then written back in invariant form, so "12, 34,x" becomes the list
            ' 12,34 and non-numeric text never reaches the statement.
            For Each s_Ref As String In dvRef.ToString(Database_Utils.P).Split(","c)
                Dim i_Ref As Integer
                If Integer.TryParse(s_Ref.Trim, i_Ref) Then s_Refs.Add(i_Ref.ToString(System.Globalization.CultureInfo.InvariantCulture))
            Next
            s_where += "[dvRef] IN (" & String.Join(",", s_Refs) & ")"
        End If


        'end statement
        sq1 = s_Header + s_where + " order by [dvRef], [Direction], [Amount_Start] ASC"

        ' The statement sorts by device, then direction, then start time, so each device's
        ' readings for one direction come back in time order.
        Try
            Return GetEnergyDataUtil(sq1)

        Catch ex As Exception
            Call Global_Utils.WriteMon("Error", "Exception retrieving energy data entries using statement: //" & sq1 & "//, Exception=" & ex.Message, "", 0, "HomeSeer", 0, True)
            ' On an exception this method returns Nothing, while GetEnergyDataUtil returns an
            ' empty list on its own failures, so callers must handle both results.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Runs the given SELECT against EnergyData and turns each row into an EnergyData object.
    ''' DBLock is held through the whole read, so it cannot overlap with any other method of this
    ''' class.
    ''' </summary>
    Private Function GetEnergyDataUtil(sq1 As String) As List(Of EnergyAPIModule.EnergyData)
        ' Retrieves data for the given statement, if no data was found or error occurred, return an empty list
        Global_Utils.fDEBUG_DATABASE("GetEnergyDataUtil")
        Dim L As New List(Of EnergyAPIModule.EnergyData)

        If Global_Utils.StringIsNullOrEmpty(sq1) Then Return L

        Dim Connect As SQLiteConnection = Nothing      ' Local for this routine only.
        Dim Command As SQLiteCommand = Nothing
        Dim Reader As SQLiteDataReader = Nothing
        SyncLock DBLock

            Connect = GetConnectionADODB(DBOpenMode.Read)
            ' Returning from inside SyncLock releases DBLock, so an unavailable connection still
            ' frees the lock.
            If Connect Is Nothing Then Return L

            Try
                ' A new EnergyData is created for every row, so the list entries are separate
                ' objects.
                Dim ED As New EnergyAPIModule.EnergyData(1)
                Command = Connect.CreateCommand
                Command.CommandText = sq1
                Reader = Command.ExecuteReader
                If Reader.HasRows Then
                    Do While Reader.Read
                        ED = New EnergyAPIModule.EnergyData(1)
                        ED.ID = Reader("ID")
                        ED.dvRef = Reader("dvRef")
                        ED.Amount = Reader("Amount")
                        ' Columns 4 and 5 are read by position, so this depends on Amount_Start
                        ' and Amount_End being the fifth and sixth columns of the table. If a
                        ' value does not match the format, TryParseExact sets the date to
                        ' DateTime.MinValue and the row is still added.
                        Date.TryParseExact(Reader.GetString(4), "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ED.Amount_Start)
                        Date.TryParseExact(Reader.GetString(5), "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ED.Amount_End)
                        ED.Duration = Reader("Duration")
                        ED.Rate = Reader("Rate")
                        ED.UserCode = Reader("UserCode")
                        ' Direction is stored as a number and converted back to the enum here.
                        ED.Direction = CType(Reader("Direction"), EnergyAPIModule.enumEnergyDirection)
                        L.Add(ED)
                    Loop
                    Reader.Close()
                    Return L
                Else
                    Reader.Close()
                    Return L
                End If

            Catch ex As Exception
                Call Global_Utils.WriteMon("Error", "(1) Failed to retrieve Energy data records (util) : " _
                                 & ex.Message & ": " & sq1, "", 0, "HomeSeer", 0, True)
                ' Clearing drops rows read before the error, so a caller gets either the full
                ' result or an empty list.
                If (Not L Is Nothing) Then L.Clear()
                Return L
            Finally
                ' Finally runs on every path, including the Returns inside Try, so the connection
                ' is closed after each call.
                Command.Dispose()
                Connect.Close()
                Connect.Dispose()
            End Try
        End SyncLock

    End Function

    ''' <summary>
    ''' A positive Data.ID updates that row and returns the same ID; any other ID inserts a new row
    ''' and returns the ID read back afterwards. The result is 0 on an exception.
    ''' </summary>
    Public Function SaveGraph(Data As EnergyAPIModule.EnergyGraph) As Integer
        Dim Connect As SQLiteConnection = Nothing
        Dim Command As SQLiteCommand = Nothing
        Dim Reader As SQLiteDataReader = Nothing
        Dim sq1 As String
        Dim NewID As Integer
        SyncLock DBLock

            Connect = GetConnectionADODB(DBOpenMode.ReadWrite)
            ' False converts to 0 in this Integer function, the same value the Catch path reports
            ' for failure.
            If Connect Is Nothing Then Return False

            Try

                If Data.ID > 0 Then
                    '*****************************************
                    '** update existing entry
                    '*****************************************
                    NewID = Data.ID
                    sq1 = "UPDATE Graphs SET "
                    ' Single quotes in Name and dvRefs are doubled so the text stays inside its
                    ' SQL literal; for example it's is written as 'it''s'.
                    sq1 &= "[Name]='" & Replace(Data.Name, "'", "''") & "',"
                    sq1 &= "[DefaultGraph]=" & Data.DefaultGraph & ","
                    sq1 &= "[IsLocked]=" & Data.IsLocked & ","
                    sq1 &= "[IsVisible]=" & Data.IsVisible & ","
                    sq1 &= "[MultiLayered]=" & Data.MultiLayered & ","
                    sq1 &= "[dvRefs]='" & Replace(Data.dvRefs, "'", "''") & "' "
                    ' If no row has this ID, nothing changes but Data.ID is still returned.
                    sq1 &= "WHERE ID = " & Data.ID
                    Command = Connect.CreateCommand
                    Command.CommandText = sq1
                    Command.ExecuteNonQuery()
                Else
                    '*****************************************
                    '** add new record
                    '*****************************************
                    sq1 = "INSERT INTO Graphs ("
                    sq1 &= "[Name],"
                    sq1 &= "[DefaultGraph],"
                    sq1 &= "[IsLocked],"
                    sq1 &= "[IsVisible],"
                    sq1 &= "[MultiLayered],"
                    sq1 &= "[dvRefs]"
                    sq1 &= ") VALUES ("
                    sq1 &= "'" & Replace(Data.Name, "'", "''") & "',"
                    sq1 &= Data.DefaultGraph & ","
                    sq1 &= Data.IsLocked & ","
                    sq1 &= Data.IsVisible & ","
                    sq1 &= Data.MultiLayered & ","
                    sq1 &= "'" & Replace(Data.dvRefs, "'", "''") & "'"
                    sq1 &= ")"
                    Command = Connect.CreateCommand
                    Command.CommandText = sq1
                    Command.ExecuteNonQuery()

                    '** get the ID of the record you just entered
                    sq1 = "SELECT MAX(ID) as NewID FROM Graphs"
                    ' The highest ID in Graphs is read right after the insert, while DBLock is
                    ' still held, and returned as the new row's ID.
                    Command = Connect.CreateCommand
                    Command.CommandText = sq1
                    Reader = Command.ExecuteReader
                    If Reader.HasRows Then
                        Reader.Read()
                        NewID = Reader("NewID")
                        Reader.Close()
                    Else
                        Reader.Close()
                    End If
                End If

            Catch ex As Exception
                Call Global_Utils.WriteMon("Error", "Failed to save Energy Graph : " _
                                & ex.Message, "", 0, "HomeSeer", 0, True)
                ' A failure returns 0 even for an update, replacing the ID set earlier.
                NewID = 0
            Finally

                Command.Dispose()
                Connect.Close()
                Connect.Dispose()
            End Try

        End SyncLock

        Return NewID
    End Function


    ''' <summary>
    ''' Follows the same insert-or-update pattern as SaveGraph, but for GraphData: a positive ID
    ''' updates in place and returns it, any other ID inserts and returns the highest ID afterwards,
    ''' and an exception gives 0.
    ''' </summary>
    Public Function SaveGraphData(Data As EnergyAPIModule.EnergyGraphData) As Integer
        Dim Connect As SQLiteConnection = Nothing
        Dim Command As SQLiteCommand = Nothing
        Dim Reader As SQLiteDataReader = Nothing
        Dim sq1 As String
        Dim NewID As Integer
        SyncLock DBLock

            Connect = GetConnectionADODB(DBOpenMode.ReadWrite)
            If Connect Is Nothing Then Return False

            Try
                ' A date with no value is stored as an empty string, which GetGraphData reads back
                ' as an unset date.
                Dim s_StartDate As String = If(Data.StartDate.HasValue, Data.StartDate.Value.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), "")
                Dim s_EndDate As String = If(Data.EndDate.HasValue, Data.EndDate.Value.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), "")

                If Data.ID > 0 Then
                    '*****************************************
                    '** update existing entry
                    '*****************************************
                    NewID = Data.ID
                    sq1 = "UPDATE GraphData SET "
                    sq1 &= "[Name]='" & Replace(Data.Name, "'", "''") & "',"
                    ' The enum fields Type, Interval, gbInterval and tsInterval are stored as
                    ' their integer values.
                    sq1 &= "[Type]=" & CInt(Data.Type).ToString & ","
                    sq1 &= "[Interval]=" & CInt(Data.Interval).ToString & ","
                    sq1 &= "[StartDate]='" & s_StartDate & "',"
                    sq1 &= "[EndDate]='" & s_EndDate & "',"
                    sq1 &= "[GoBack]=" & Data.GoBack & ", "
                    sq1 &= "[gbInterval]=" & CInt(Data.gbInterval).ToString & ","
                    sq1 &= "[Timespan]=" & Data.Timespan & ", "
                    sq1 &= "[tsInterval]=" & CInt(Data.tsInterval).ToString & ","
                    sq1 &= "[FirstOf]=" & Data.FirstOf & ","
                    sq1 &= "[DynamicCalc]=" & Data.DynamicCalc & ","
                    sq1 &= "[dvRefs]='" & Replace(Data.dvRefs, "'", "''") & "',"
                    sq1 &= "[Width]=" & Data.Width & ","
                    sq1 &= "[Height]=" & Data.Height & ","
                    sq1 &= "[MobileWidth]=" & Data.MobileWidth & ","
                    sq1 &= "[MobileHeight]=" & Data.MobileHeight & ","
                    sq1 &= "[DefaultGraph]=" & Data.DefaultGraph & ","
                    ' The update does not write IsLocked or IsVisible, so those keep their stored
                    ' values; only an insert sets them.
                    sq1 &= "[YAxis]=" & Data.YAxis & " "
                    sq1 &= "WHERE ID = " & Data.ID
                    Command = Connect.CreateCommand
                    Command.CommandText = sq1
                    Command.ExecuteNonQuery()
                Else
                    '*****************************************
                    '** add new record
                    '*****************************************
                    sq1 = "INSERT INTO GraphData ("
                    sq1 &= "[Name],"
                    sq1 &= "[Type],"
                    sq1 &= "[Interval],"
                    sq1 &= "[StartDate],"
                    sq1 &= "[EndDate],"
                    sq1 &= "[GoBack],"
                    sq1 &= "[gbInterval],"
                    sq1 &= "[Timespan],"
                    sq1 &= "[tsInterval],"
                    sq1 &= "[FirstOf],"
                    sq1 &= "[DynamicCalc],"
                    sq1 &= "[dvRefs],"
                    sq1 &= "[Width],"
                    sq1 &= "[Height],"
                    sq1 &= "[MobileWidth],"
                    sq1 &= "[MobileHeight],"
                    sq1 &= "[DefaultGraph],"
                    sq1 &= "[YAxis],"
                    sq1 &= "[IsLocked],"
                    sq1 &= "[IsVisible]"
                    sq1 &= ") VALUES ("
                    sq1 &= "'" & Replace(Data.Name, "'", "''") & "',"
                    sq1 &= CInt(Data.Type).ToString & ","
                    sq1 &= CInt(Data.Interval).ToString & ","
                    sq1 &= "'" & s_StartDate & "',"
                    sq1 &= "'" & s_EndDate & "',"
                    sq1 &= Data.GoBack & ","
                    sq1 &= CInt(Data.gbInterval).ToString & ","
                    sq1 &= Data.Timespan & ","
                    sq1 &= CInt(Data.tsInterval).ToString & ","
                    sq1 &= Data.FirstOf & ","
                    sq1 &= Data.DynamicCalc & ","
                    sq1 &= "'" & Replace(Data.dvRefs, "'", "''") & "',"
                    sq1 &= Data.Width & ","
                    sq1 &= Data.Height & ","
                    sq1 &= Data.MobileWidth & ","
                    sq1 &= Data.MobileHeight & ","
                    sq1 &= Data.DefaultGraph & ","
                    sq1 &= Data.YAxis & ","
                    sq1 &= Data.IsLocked & ","
                    sq1 &= Data.IsVisible
                    sq1 &= ")"
                    Command = Connect.CreateCommand
                    Command.CommandText = sq1
                    Command.ExecuteNonQuery()

                    '** get the ID of the record you just entered
                    sq1 = "SELECT MAX(ID) as NewID FROM GraphData"
                    ' The highest ID is read under the same DBLock as the insert and returned as
                    ' the new row's ID.
                    Command = Connect.CreateCommand
                    Command.CommandText = sq1
                    Reader = Command.ExecuteReader
                    If Reader.HasRows Then
                        Reader.Read()
                        NewID = Reader("NewID")
                        Reader.Close()
                    Else
                        Reader.Close()
                    End If
                End If

            Catch ex As Exception
                Call Global_Utils.WriteMon("Error", "Failed to save Energy GraphData : " _
                                & ex.Message, "", 0, "HomeSeer", 0, True)
                NewID = 0
            Finally

                Command.Dispose()
                Connect.Close()
                Connect.Dispose()
            End Try

        End SyncLock

        Return NewID
    End Function

    ''' <summary>
    ''' A non-negative ID loads the Graphs row with that ID; a negative ID loads the row with
    ''' DefaultGraph = 1, and only the first row read is used if several are flagged. The result is
    ''' Nothing when no row matches or no connection opens.
    ''' </summary>
    Public Function GetGraph(ID As Integer) As EnergyAPIModule.EnergyGraph
        Dim Connect As SQLiteConnection = Nothing
        Dim Command As SQLiteCommand = Nothing
        Dim Reader As SQLiteDataReader = Nothing
        Dim sq1 As String
        Dim TempGraph As EnergyAPIModule.EnergyGraph = Nothing

        SyncLock DBLock
            Connect = GetConnectionADODB(DBOpenMode.Read)
            If Connect Is Nothing Then Return Nothing

            Try

                ' Zero counts as a real ID here, so GetGraph(0) looks for ID 0, not for the
                ' default graph.
                If ID >= 0 Then
                    sq1 = "SELECT * FROM Graphs WHERE ID=" & ID
                Else
                    sq1 = "SELECT * FROM Graphs WHERE DefaultGraph = 1"
                End If

                Command = Connect.CreateCommand
                Command.CommandText = sq1
                Reader = Command.ExecuteReader
                If Reader.HasRows Then
                    Reader.Read()
                    TempGraph = New EnergyAPIModule.EnergyGraph
                    TempGraph.ID = Reader("ID")
                    TempGraph.Name = Reader("Name")
                    TempGraph.DefaultGraph = Reader("DefaultGraph")
                    TempGraph.IsLocked = Reader("IsLocked")
                    TempGraph.IsVisible = Reader("IsVisible")
                    TempGraph.MultiLayered = Reader("MultiLayered")
                    TempGraph.dvRefs = Reader("dvRefs")

                    Reader.Close()
                Else
                    Reader.Close()
                End If
            Catch ex As Exception
                Call Global_Utils.WriteMon("Error", "Failed to retrieve Energy Graph : " _
                                & ex.Message, "", 0, "HomeSeer", 0, True)
            Finally
                Command.Dispose()
                Connect.Close()
                Connect.Dispose()
            End Try

        End SyncLock

        Return TempGraph
    End Function

    ''' <summary>
    ''' Works like GetGraph but fills an EnergyGraphData from GraphData: a non-negative ID selects
    ''' by ID and a negative ID selects the first row with DefaultGraph = 1.
    ''' </summary>
    Public Function GetGraphData(ID As Integer) As EnergyAPIModule.EnergyGraphData
        Dim Connect As SQLiteConnection = Nothing
        Dim Command As SQLiteCommand = Nothing
        Dim Reader As SQLiteDataReader = Nothing
        Dim sq1 As String
        Dim TempGraphData As EnergyAPIModule.EnergyGraphData = Nothing
        Dim dtTempdate As String = ""

        SyncLock DBLock
            Connect = GetConnectionADODB(DBOpenMode.Read)
            If Connect Is Nothing Then Return Nothing

            Try

                If ID >= 0 Then
                    sq1 = "SELECT * FROM GraphData WHERE ID=" & ID
                Else
                    sq1 = "SELECT * FROM GraphData WHERE DefaultGraph = 1"
                End If

                Command = Connect.CreateCommand
                Command.CommandText = sq1
                Reader = Command.ExecuteReader
                If Reader.HasRows Then
                    Reader.Read()
                    TempGraphData = New EnergyAPIModule.EnergyGraphData
                    TempGraphData.ID = Reader("ID")
                    TempGraphData.Name = Reader("Name")
                    TempGraphData.Type = Reader("Type")
                    TempGraphData.Interval = Reader("Interval")
                    ' Columns 4 and 5 are read by position as StartDate and EndDate, and an empty
                    ' string leaves the date unset, the same form SaveGraphData writes for a
                    ' missing date.
                    dtTempdate = Reader.GetString(4).ToString
                    If dtTempdate <> "" Then
                        Date.TryParseExact(dtTempdate, "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, TempGraphData.StartDate)
                    End If
                    dtTempdate = Reader.GetString(5).ToString
                    If dtTempdate <> "" Then
                        Date.TryParseExact(dtTempdate, "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, TempGraphData.EndDate)
                    End If
                    TempGraphData.GoBack = Reader("GoBack")
                    TempGraphData.gbInterval = Reader("gbInterval")
                    TempGraphData.Timespan = Reader("Timespan")
                    TempGraphData.tsInterval = Reader("tsInterval")
                    TempGraphData.FirstOf = Reader("FirstOf")
                    TempGraphData.DynamicCalc = Reader("DynamicCalc")
                    TempGraphData.dvRefs = Reader("dvRefs")
                    TempGraphData.Width = Reader("Width")
                    TempGraphData.Height = Reader("Height")
                    TempGraphData.MobileWidth = Reader("MobileWidth")
                    TempGraphData.MobileHeight = Reader("MobileHeight")
                    TempGraphData.DefaultGraph = Reader("DefaultGraph")
                    TempGraphData.YAxis = Reader("YAxis")
                    TempGraphData.IsLocked = Reader("IsLocked")
                    TempGraphData.IsVisible = Reader("IsVisible")

                    Reader.Close()
                Else
                    Reader.Close()
                End If
            Catch ex As Exception
                Call Global_Utils.WriteMon("Error", "Failed to retrieve Energy GraphData : " _
                                & ex.Message, "", 0, "HomeSeer", 0, True)
            Finally
                Command.Dispose()
                Connect.Close()
                Connect.Dispose()
            End Try

        End SyncLock

        Return TempGraphData
    End Function

    ''' <summary>
    ''' Replaces every link of graph ID with the entries of Col, then sets the graph's MultiLayered
    ''' flag from the count. For example Col {3,7} stores two links and sets MultiLayered to 1, and
    ''' an empty Col removes all links and sets it to 0.
    ''' </summary>
    Public Function SaveGraphLinks(ID As Integer, Col As List(Of Integer)) As Boolean
        Dim Connect As SQLiteConnection = Nothing
        Dim Command As SQLiteCommand = Nothing
        Dim sq1 As String
        Dim i As Integer
        Dim rtn As Boolean = True

        SyncLock DBLock

            Connect = GetConnectionADODB(DBOpenMode.ReadWrite)
            If Connect Is Nothing Then Return False

            Try
                '*****************************************
                '** delete existing entries
                '*****************************************
                sq1 = "DELETE FROM LinkedGraphs WHERE PrimaryID=" & ID
                ' Existing links are deleted first, so saving the same graph again replaces its
                ' links instead of adding to them.
                Command = Connect.CreateCommand
                Command.CommandText = sq1
                Command.ExecuteNonQuery()
                '*****************************************
                '** add new record
                '*****************************************
                For Each i In Col
                    ' Each entry of Col is inserted as its own row, so duplicate entries are also
                    ' counted in the MultiLayered test below.
                    sq1 = "INSERT INTO LinkedGraphs(PrimaryID,LinkedID) VALUES (" & ID & "," & i & ")"
                    Command = Connect.CreateCommand
                    Command.CommandText = sq1
                    Command.ExecuteNonQuery()
                Next
                ' More than one linked graph marks the graph as multi-layered; zero or one link
                ' clears the flag.
                If Col.Count > 1 Then
                    sq1 = "UPDATE Graphs SET MultiLayered = 1 WHERE ID=" & ID
                Else
                    sq1 = "UPDATE Graphs SET MultiLayered = 0 WHERE ID=" & ID
                End If
                Command = Connect.CreateCommand
                Command.CommandText = sq1
                Command.ExecuteNonQuery()
            Catch ex As Exception
                Call Global_Utils.WriteMon("Error", "Failed to Update Energy LinkedGraphs : " _
                                & ex.Message, "", 0, "HomeSeer", 0, True)
                rtn = False
            Finally

                Command.Dispose()
                Connect.Close()
                Connect.Dispose()
            End Try

        End SyncLock

        ' True unless an exception occurred; a missing connection returns False earlier.
        Return rtn
    End Function

End Class
End Namespace
