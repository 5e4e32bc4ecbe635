' Builds lookup lists from the energy database: energy devices with display names, graphs and
' graph layers by ID, and the layer IDs linked to one graph. It also deletes graphs and layers and
' seeds a default graph. Each method here that queries directly takes DBLock and opens its own
' connection through GetConnectionADODB. It closes and disposes that connection in Finally, so
' these calls run one at a time; SaveDefaultGraphData instead uses the caller's open connection.
' Failures are logged with WriteMon and come back as an empty list or False rather than an
' exception. LinkedGraphs joins the tables: PrimaryID holds a Graphs ID and LinkedID a GraphData
' ID.
Imports System.Data.SQLite
Imports HomeSeerAPI

Namespace AlvoTra
    Partial Friend Class EnergyDatabase

        ''' <summary>
        ''' The energy devices by reference, each with its name (the device's full name while the
        ''' device exists, otherwise the name kept in the Energy table), in reference order.
        ''' </summary>
        Public Function GetEnergyRefs() As SortedList(Of Integer, String)
            ' An empty string parses to no references, which leaves the filter empty and so
            ' returns every device.
            Return GetEnergyRefs("")
        End Function

        ''' <summary>
        ''' As GetEnergyRefs(), limited to the references in dvRefs (comma separated); an empty list
        ''' gives every energy device.
        ''' </summary>
        Public Function GetEnergyRefs(ByVal dvRefs As String) As SortedList(Of Integer, String)
            Dim result As New SortedList(Of Integer, String)
            ' Parts that do not parse are skipped: "12, x,15" filters to 12 and 15, but "x" alone
            ' leaves the set empty and returns every device.
            Dim wanted As New HashSet(Of Integer)
            If dvRefs IsNot Nothing Then
                For Each s As String In dvRefs.Split(","c)
                    Dim r As Integer
                    If Integer.TryParse(s.Trim, r) Then wanted.Add(r)
                Next
            End If
            Dim all As List(Of EnergyMod.Energy) = Nothing
            Try
                ' A failure reading the Energy table is treated like no data, so the caller gets
                ' an empty list.
                all = GetAllEnergy()
            Catch ex As Exception
                all = Nothing
            End Try
            If all Is Nothing Then Return result
            For Each e As EnergyMod.Energy In all
                If e Is Nothing Then Continue For
                If wanted.Count > 0 AndAlso Not wanted.Contains(e.dvRef) Then Continue For
                ' SortedList.Add throws on a repeated key, so only the first Energy row for a
                ' reference is kept.
                If result.ContainsKey(e.dvRef) Then Continue For
                Dim n As String = ""
                Dim dv As Classes.DeviceClass = Nothing
                Try
                    ' Devices are keyed "K" plus the reference, e.g. 123 becomes "K123"; any
                    ' exception from the lookup falls back to the stored name.
                    dv = CType(DeviceListSL.Item("K" & e.dvRef.ToString), Classes.DeviceClass)
                Catch ex As Exception
                    dv = Nothing
                End Try
                If dv IsNot Nothing Then
                    n = DeviceName(dv, True)
                Else
                    ' Nothing parts become empty and Trim strips the outer spaces: Location2
                    ' Nothing, Location "Kitchen", Name "Fridge" gives "Kitchen Fridge". An empty
                    ' middle part leaves a double space inside.
                    n = (If(e.Location2, "") & " " & If(e.Location, "") & " " & If(e.Name, "")).Trim
                End If
                result.Add(e.dvRef, n)
            Next
            Return result
        End Function

        ''' <summary>
        ''' How many devices have readings that start after StartDate and end before EndDate.
        ''' </summary>
        Public Function GetEnergyRefs(ByVal StartDate As Date, ByVal EndDate As Date) As Integer
            ' The dates go to GetEnergy_Refs as text in the current culture's format; a Nothing
            ' result counts as zero devices.
            Dim l As List(Of Integer) = GetEnergy_Refs(StartDate.ToString, EndDate.ToString)
            If l Is Nothing Then Return 0
            Return l.Count
        End Function

        ''' <summary>
        ''' The graphs by ID with their names; with IncludeHidden False only the visible ones.
        ''' </summary>
        Public Function GetGraphIDs(Optional ByVal IncludeHidden As Boolean = True) As SortedList(Of Integer, String)
            ' IDNames reads the columns by position, so ID, Name, IsVisible must stay in this
            ' order.
            Return IDNames("SELECT ID, Name, IsVisible FROM Graphs", IncludeHidden)
        End Function

        ''' <summary>
        ''' Every graph layer (GraphData) by ID with its name.
        ''' </summary>
        Public Function GetGraphDataIDs() As SortedList(Of Integer, String)
            Return IDNames("SELECT ID, Name, IsVisible FROM GraphData", True)
        End Function

        ''' <summary>
        ''' The IDs of the layers linked to the graph GraphID.
        ''' </summary>
        Public Function GetGraphDataIDs(ByVal GraphID As Integer) As List(Of Integer)
            Dim l As New List(Of Integer)
            SyncLock DBLock
                Dim conn As SQLiteConnection = GetConnectionADODB(DBOpenMode.Read)
                If conn Is Nothing Then Return l
                Try
                    Using cmd As SQLiteCommand = conn.CreateCommand
                        ' GraphID is an Integer, so only digits reach the SQL text; ORDER BY ID
                        ' returns the layers in the order their links were added.
                        cmd.CommandText = "SELECT LinkedID FROM LinkedGraphs WHERE PrimaryID=" & GraphID.ToString & " ORDER BY ID"
                        Using r As SQLiteDataReader = cmd.ExecuteReader
                            While r.Read
                                If Not r.IsDBNull(0) Then l.Add(Convert.ToInt32(r.GetValue(0)))
                            End While
                        End Using
                    End Using
                Catch ex As Exception
                    WriteMon("Error", "Failed to read the layers of energy graph " & GraphID.ToString & ": " & ex.Message, "", 0, "BravoBex", 0, True)
                Finally
                    ' Finally closes the connection on success and on error; a Nothing connection
                    ' has already returned before the Try.
                    conn.Close()
                    conn.Dispose()
                End Try
            End SyncLock
            Return l
        End Function

        ''' <summary>
        ''' Reads any query whose first three columns are ID, name and a visibility flag. It skips
        ''' rows with a NULL ID and returns whatever it read before an error.
        ''' </summary>
        Private Function IDNames(ByVal SQL As String, ByVal IncludeHidden As Boolean) As SortedList(Of Integer, String)
            Dim l As New SortedList(Of Integer, String)
            SyncLock DBLock
                Dim conn As SQLiteConnection = GetConnectionADODB(DBOpenMode.Read)
                If conn Is Nothing Then Return l
                Try
                    Using cmd As SQLiteCommand = conn.CreateCommand
                        cmd.CommandText = SQL
                        Using r As SQLiteDataReader = cmd.ExecuteReader
                            While r.Read
                                If r.IsDBNull(0) Then Continue While
                                ' A row is hidden only when IsVisible is non-NULL and 0; a NULL
                                ' IsVisible counts as visible.
                                If Not IncludeHidden AndAlso Not r.IsDBNull(2) AndAlso Convert.ToInt64(r.GetValue(2)) = 0 Then Continue While
                                Dim id As Integer = Convert.ToInt32(r.GetValue(0))
                                Dim n As String = If(r.IsDBNull(1), "", Convert.ToString(r.GetValue(1)))
                                ' A repeated ID keeps the name from its first row.
                                If Not l.ContainsKey(id) Then l.Add(id, n)
                            End While
                        End Using
                    End Using
                Catch ex As Exception
                    WriteMon("Error", "Failed to read the energy graphs: " & ex.Message, "", 0, "BravoBex", 0, True)
                Finally
                    conn.Close()
                    conn.Dispose()
                End Try
            End SyncLock
            Return l
        End Function

        ''' <summary>
        ''' Deletes a graph and its links to layers (the layers stay).
        ''' </summary>
        Public Function DeleteGraph(ByVal GraphID As Integer) As Boolean
            ' The links are removed before the graph row. The statements run in order, and the
            ' first failure stops the rest and returns False.
            Return RunStatements("DELETE FROM LinkedGraphs WHERE PrimaryID=" & GraphID.ToString, "DELETE FROM Graphs WHERE ID=" & GraphID.ToString)
        End Function

        ''' <summary>
        ''' Deletes a graph layer and its links from graphs.
        ''' </summary>
        Public Function DeleteGraphData(ByVal GraphDataID As Integer) As Boolean
            ' Every graph that showed this layer loses the link, but the graphs themselves stay.
            Return RunStatements("DELETE FROM LinkedGraphs WHERE LinkedID=" & GraphDataID.ToString, "DELETE FROM GraphData WHERE ID=" & GraphDataID.ToString)
        End Function

        ''' <summary>
        ''' Runs the statements in the given order on one read-write connection and returns True
        ''' only when all of them ran.
        ''' </summary>
        Private Function RunStatements(ByVal ParamArray SQL() As String) As Boolean
            SyncLock DBLock
                Dim conn As SQLiteConnection = GetConnectionADODB(DBOpenMode.ReadWrite)
                If conn Is Nothing Then Return False
                Try
                    For Each s As String In SQL
                        Using cmd As SQLiteCommand = conn.CreateCommand
                            cmd.CommandText = s
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                    Return True
                Catch ex As Exception
                    WriteMon("Error", "Failed to change the energy graphs: " & ex.Message, "", 0, "BravoBex", 0, True)
                    Return False
                Finally
                    conn.Close()
                    conn.Dispose()
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Seeds a new GraphData table: one default graph ("Energy") showing one layer, the last 24
        ''' hours of every energy device in hourly steps. Uses the caller's open connection.
        ''' </summary>
        Private Sub SaveDefaultGraphData(ByRef conn As SQLiteConnection)
            ' The caller owns the connection, so it is neither closed nor disposed here.
            If conn Is Nothing Then Exit Sub
            Try
                ' The layer is hourly, going back 24 hours over a 24-hour span, drawn at 800x400
                ' or 320x240 on mobile, and marked default and visible. The link row takes MAX(ID)
                ' from Graphs and GraphData, so it must run after both inserts to pick up the rows
                ' just added.
                Dim statements() As String = {
                    "INSERT INTO GraphData ([Name],[Type],[Interval],[StartDate],[EndDate],[GoBack],[gbInterval],[Timespan],[tsInterval],[FirstOf],[DynamicCalc],[dvRefs],[Width],[Height],[MobileWidth],[MobileHeight],[DefaultGraph],[YAxis],[IsLocked],[IsVisible]) " &
                    "VALUES ('Last 24 Hours',0," & CInt(EnergyAPIModule.eGraphInterval.Hour).ToString & ",'','',24," & CInt(EnergyAPIModule.eGraphInterval.Hour).ToString & ",24," & CInt(EnergyAPIModule.eGraphInterval.Hour).ToString & ",0,0,'',800,400,320,240,1,0,0,1)",
                    "INSERT INTO Graphs ([Name],[DefaultGraph],[IsLocked],[IsVisible],[MultiLayered],[dvRefs]) VALUES ('Energy',1,0,1,0,'')",
                    "INSERT INTO LinkedGraphs ([PrimaryID],[LinkedID]) SELECT (SELECT MAX(ID) FROM Graphs), (SELECT MAX(ID) FROM GraphData)"}
                For Each s As String In statements
                    Using cmd As SQLiteCommand = conn.CreateCommand
                        cmd.CommandText = s
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            Catch ex As Exception
                ' Errors are logged, not rethrown, so the caller carries on; rows inserted before
                ' the failure remain.
                WriteMon("Error", "Failed to add the default energy graph: " & ex.Message, "", 0, "BravoBex", 0, True)
            End Try
        End Sub

    End Class
End Namespace
