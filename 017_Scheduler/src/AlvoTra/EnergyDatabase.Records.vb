' Stores energy devices in the SQLite table Energy and their readings in EnergyData, and reads the
' readings back. Each method here that opens a connection gets it from GetConnectionADODB, runs
' its SQL while holding DBLock, and closes and disposes the connection in its Finally block.
' AddUpdateEnergy is the public entry point for device rows: it asks EnergyExistsInDB whether the
' row exists, then calls the private AddEnergyRecord or UpdateEnergyRecord. AddDataRecords inserts
' a batch of readings, and the query methods filter on dates written as invariant "yyyy-MM-dd
' HH:mm:ss" text. That text sorts in time order, so SQLite's plain string comparisons also order
' by time. The write paths return True without touching the database when gEnergySizeMB is 0.
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Globalization
Imports System.Text
Imports Scheduler.Classes

Namespace AlvoTra
    Partial Friend Class EnergyDatabase

        ''' <summary>
        ''' Returns the distinct dvRef values in EnergyData, or Nothing when the connection fails,
        ''' no rows match, or the query throws, so callers must test for Nothing rather than for an
        ''' empty list. The connection is opened before DBLock is taken, unlike the other methods
        ''' here.
        ''' </summary>
        Public Function GetEnergy_Refs(Optional StartDate As String = "", Optional EndDate As String = "") As List(Of Integer)
            Dim connectionSource As SQLiteConnection = Nothing
            Dim myCmd As SQLiteCommand = Nothing
            Dim myReader As SQLiteDataReader = Nothing

            Dim sQuery As String = ""
            Dim rval As List(Of Integer) = Nothing

            connectionSource = GetConnectionADODB(DBOpenMode.Read)
            If connectionSource Is Nothing Then
                Return Nothing
            End If
            ' The end date is only applied when a start date is also given; an EndDate passed
            ' alone is ignored and every row is scanned. Both bounds are strict, so a reading
            ' starting exactly at StartDate is excluded.
            If StartDate <> "" Then
                ' CDate parses using the current culture, and the result is then written in the
                ' invariant sortable form. For example, a start of 1 March 2024 08:00 becomes the
                ' text '2024-03-01 08:00:00'.
                sQuery = " WHERE [Amount_Start] > '" & CDate(StartDate).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
                If EndDate <> "" Then
                    sQuery &= " AND [Amount_End] < '" & CDate(EndDate).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
                End If
            End If

            SyncLock DBLock
                Try
                    myCmd = connectionSource.CreateCommand

                    myCmd.CommandText = "SELECT Distinct(dvRef) FROM [EnergyData]" & sQuery
                    myReader = myCmd.ExecuteReader
                    ' The list is only created when rows exist, which is why an empty result comes
                    ' back as Nothing.
                    If myReader.HasRows Then

                        rval = New List(Of Integer)
                        While myReader.Read
                            rval.Add(CInt(myReader("dvRef")))
                        End While
                        myReader.Close()
                    Else
                        myReader.Close()
                    End If

                Catch ex As Exception
                    WriteMon("Error", "Failed to retrieve EnergyData Ref IDs : " & ex.Message)
                Finally
                    myCmd.Dispose()
                    connectionSource.Close()
                    connectionSource.Dispose()
                End Try
            End SyncLock

            Return rval

        End Function

        ''' <summary>
        ''' Returns True when the configured database size is 0, so callers treat a disabled
        ''' database as a successful save. Any failure to learn whether the row exists gives False
        ''' and writes nothing.
        ''' </summary>
        Public Function AddUpdateEnergy(ByRef E As EnergyMod.Energy) As Boolean
            If E Is Nothing Then Return False
            If gEnergySizeMB = 0 Then
                fDEBUG_DATABASE("AddUpdateEnergy called for dvRef=" & E.dvRef.ToString & _
                        ", but the energy database size is set to 0 by the user - nothing to do.")
                Return True
            End If
            fDEBUG_DATABASE("AddUpdateEnergy called with dvRef=" & E.dvRef.ToString)

            Dim existsResult As enumExistsDB

            Try
                ' EnergyExistsInDB already turns its own errors into Error_Occurred; this Catch
                ' also maps anything thrown before its Try to the same result.
                existsResult = Me.EnergyExistsInDB(E.dvRef)
            Catch ex As Exception
                existsResult = enumExistsDB.Error_Occurred
            End Try

            If existsResult = enumExistsDB.No Then
                fDEBUG_DATABASE("EnergyAddUpdate(Ref=" & E.dvRef.ToString & ") CALLING ADD")
                Return Me.AddEnergyRecord(E)
            ElseIf existsResult = enumExistsDB.Yes Then
                fDEBUG_DATABASE("EnergyAddUpdate(Ref=" & E.dvRef.ToString & ") CALLING UPDATE")
                Return Me.UpdateEnergyRecord(E)
            Else
                fDEBUG_DATABASE("EnergyAddUpdate(Ref=" & E.dvRef.ToString & ") ERROR GETTING STATUS OF ENERGY RECORD IN THE DATABASE")
                Return False
            End If

        End Function

        ''' <summary>
        ''' Checks the Energy device table, not the EnergyData readings table. LIMIT 1 stops the
        ''' scan at the first match.
        ''' </summary>
        Public Function EnergyExistsInDB(ByVal ref As Integer) As enumExistsDB
            Dim connectionSource As SQLiteConnection = Nothing
            Dim myCmd As SQLiteCommand = Nothing
            Dim myReader As SQLiteDataReader = Nothing

            fDEBUG_DATABASE("EnergyExistsInDB(Ref=" & ref.ToString & ")")

            ' The connection is opened inside the lock here. If it cannot be opened, the method
            ' returns Error_Occurred before the Try, so the Finally block never sees a Nothing
            ' connection.
            SyncLock DBLock
                connectionSource = GetConnectionADODB(DBOpenMode.Read)
                If connectionSource Is Nothing Then
                    Return enumExistsDB.Error_Occurred
                End If

                Try
                    myCmd = connectionSource.CreateCommand

                    myCmd.CommandText = "SELECT * from Energy WHERE dvRef = " & ref.ToString(P) & " LIMIT 1"
                    myReader = myCmd.ExecuteReader
                    ' Each Return inside the Try still runs the Finally block, so the command and
                    ' connection are released on every path.
                    If myReader.HasRows Then
                        myReader.Close()
                        Return enumExistsDB.Yes
                    Else
                        myReader.Close()
                        Return enumExistsDB.No
                    End If

                Catch ex As Exception
                    fDEBUG_DATABASE("Exception in EnergyExistsInDB (Ref=" & ref.ToString & "): " & ex.Message)
                    Return enumExistsDB.Error_Occurred
                Finally
                    myCmd.Dispose()
                    connectionSource.Close()
                    connectionSource.Dispose()
                End Try
            End SyncLock

        End Function

        ''' <summary>
        ''' Only reached through AddUpdateEnergy after the row was found missing, but it repeats the
        ''' null and size checks.
        ''' </summary>
        Private Function AddEnergyRecord(ByRef E As EnergyMod.Energy) As Boolean
            If E Is Nothing Then Return False

            If gEnergySizeMB = 0 Then
                fDEBUG_DATABASE("AddEnergyRecord for device " & DeviceName(E.dvRef) & ", but the energy database is disabled by the user.")
                Return True
            Else
                fDEBUG_DATABASE("AddEnergyRecord for device " & DeviceName(E.dvRef))
            End If

            Dim connectionSource As SQLiteConnection = Nothing
            Dim myCmd As SQLiteCommand = Nothing
            Dim sQuery As String

            ' The parent is looked up before the lock is taken. ParentRef stays "0" when the
            ' device has no parent, and that 0 is what gets stored in the new row.
            Dim tmpDev As DeviceClass = GetDeviceByRef(E.dvRef).HSGetParent
            Dim ParentRef As String = "0"
            If Not tmpDev Is Nothing Then
                ParentRef = tmpDev.Ref.ToString
            End If

            SyncLock DBLock
                connectionSource = GetConnectionADODB(DBOpenMode.ReadWrite)
                If connectionSource Is Nothing Then
                    Return False
                End If

                Dim myTrans As SQLiteTransaction = Nothing
                ' sQuery holds the last SQL text built so the Catch blocks can log the statement
                ' that failed.
                sQuery = ""

                ' No transaction is started here, so myTrans stays Nothing and each INSERT commits
                ' on its own. If the parent insert throws, the method returns False even though
                ' the device row was already written.
                Try
                    myCmd = connectionSource.CreateCommand
                    Dim SB As StringBuilder

                    'First, add the entry to the ENERGY table
                    Dim CommandString = ""
                    'Insert Statement

                    CommandString = "INSERT INTO [Energy] ("
                    CommandString = CommandString & "[dvRef],"
                    CommandString = CommandString & "[Name],"
                    CommandString = CommandString & "[Location],"
                    CommandString = CommandString & "[Location2],"
                    CommandString = CommandString & "[DateAdded],"
                    CommandString = CommandString & "[EnergyType],"
                    CommandString = CommandString & "[ParentRef]"
                    CommandString = CommandString & ") VALUES ("

                    SB = New System.Text.StringBuilder
                    SB.Append(CommandString)
                    SB.Append(E.dvRef.ToString(P) & ",")
                    SB.Append(DBTextQ(E.Name) & ",")
                    SB.Append(DBTextQ(E.Location) & ",")
                    SB.Append(DBTextQ(E.Location2) & ",")
                    SB.Append(DBDateQ(E.DateAdded) & ",")
                    SB.Append(Convert.ToInt32(E.EnergyType).ToString(P) & ",")
                    SB.Append(ParentRef)
                    SB.Append(");")

                    sQuery = SB.ToString
                    myCmd.CommandText = sQuery
                    myCmd.ExecuteNonQuery()


                    ' A parent ref greater than 0 means GetDeviceByRef found a parent, so tmpDev
                    ' is not Nothing on this path.
                    If CDbl(ParentRef) > 0 Then
                        'Add the parent device entry to the Energy table
                        CommandString = "INSERT OR IGNORE INTO [Energy] ("
                        CommandString = CommandString & "[dvRef],"
                        CommandString = CommandString & "[Name],"
                        CommandString = CommandString & "[Location],"
                        CommandString = CommandString & "[Location2],"
                        CommandString = CommandString & "[DateAdded],"
                        CommandString = CommandString & "[EnergyType],"
                        CommandString = CommandString & "[ParentRef]"
                        CommandString = CommandString & ") VALUES ("

                        Dim CommandEnd As String = ") ;"

                        Dim sbParent As New StringBuilder
                        sbParent.Append(CommandString)
                        sbParent.Append(tmpDev.Ref.ToString & ",")
                        sbParent.Append(DBTextQ(tmpDev.Name) & ",")
                        sbParent.Append(DBTextQ(tmpDev.Location) & ",")
                        sbParent.Append(DBTextQ(tmpDev.Location2) & ",")
                        ' The parent row is stamped with the current time and type PARENT, and its
                        ' own ParentRef is 0.
                        sbParent.Append(DBDateQ(Now) & ",")

                        sbParent.Append(Convert.ToInt32(EnergyMod.enumEnergyType.PARENT).ToString(P) & ",")

                        sbParent.Append("0")
                        sbParent.Append(CommandEnd)


                        ' The first command is disposed and a new one is created before the second
                        ' statement runs; the Finally block disposes this second command.
                        myCmd.Dispose()
                        myCmd = connectionSource.CreateCommand
                        sQuery = sbParent.ToString
                        myCmd.CommandText = sQuery
                        myCmd.ExecuteNonQuery()
                    End If

                    Return True

                Catch sqlex As SQLiteException
                    WriteMon("Error", "SQL Exception adding energy record to the ENERGY database(" & Erl() & "): " & _
                        sqlex.Message & ", Code=" & sqlex.ErrorCode.ToString & " SQL=" & sQuery)
                    Return False

                Catch ex As Exception
                    WriteMon("Error", "Exception adding energy record to the ENERGY database(" & Erl() & "): " & _
                    ex.Message & " SQL=" & sQuery)
                    Return False

                Finally
                    If myTrans IsNot Nothing Then myTrans.Dispose()
                    myCmd.Dispose()
                    connectionSource.Close()
                    connectionSource.Dispose()
                End Try
            End SyncLock

        End Function

        ''' <summary>
        ''' Inserts every non-null reading in one transaction, so the batch is all or nothing. On
        ''' any exception Commit is never reached, and disposing the uncommitted transaction in
        ''' Finally rolls it back. A null list returns False. An empty list, a paused system, or a
        ''' size of 0 all return True with nothing written.
        ''' </summary>
        Friend Function AddDataRecords(ByRef colEntries As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)) As Boolean
            ' The configured price per kWh is read again on each call, before any early return.
            Dim gEnergyRatekwh As Double = Convert.ToDouble(GetConfigSetting("", "Settings", "gEnergyRatekwh", ToDouble(".13")))
            If colEntries Is Nothing Then Return False
            If colEntries.Count = 0 Then Return True

            If gPauseSystem Then Return True

            If gEnergySizeMB = 0 Then
                fDEBUG_DATABASE("AddDataRecords to the Energy Database, but the energy database is disabled by the user, nothing to do.")
                Return True
            Else
                fDEBUG_DATABASE("AddDataRecords for the Energy Database, collection count = " & colEntries.Count.ToString)
            End If
            Dim connectionSource As SQLiteConnection = Nothing
            Dim myCmd As SQLiteCommand = Nothing
            Dim sQuery As String

            SyncLock DBLock
                connectionSource = GetConnectionADODB(DBOpenMode.ReadWrite)
                If connectionSource Is Nothing Then
                    Return False
                End If

                Dim myTrans As SQLiteTransaction = Nothing
                sQuery = ""

                Try
                    myCmd = connectionSource.CreateCommand

                    ' One transaction around many single-row INSERTs also avoids a separate disk
                    ' commit for each row.
                    myTrans = connectionSource.BeginTransaction

                    Dim sCmdPreface As String
                    Dim sSaveRate As String

                    sCmdPreface = ""
                    sSaveRate = ""

                    Dim to_sec As TimeSpan

                    'INSERT INTO table1 (field1, field2, field3...) VALUES (value1, value2, value3...)

                    sCmdPreface = "INSERT INTO [EnergyData] ("
                    sCmdPreface = sCmdPreface & "[dvRef],"
                    sCmdPreface = sCmdPreface & "[Direction],"
                    sCmdPreface = sCmdPreface & "[Amount],"
                    sCmdPreface = sCmdPreface & "[Amount_Start],"
                    sCmdPreface = sCmdPreface & "[Amount_End],"
                    sCmdPreface = sCmdPreface & "[Duration],"
                    sCmdPreface = sCmdPreface & "[Rate],"
                    sCmdPreface = sCmdPreface & "[UserCode]"
                    sCmdPreface = sCmdPreface & ") VALUES ("

                    For Each entry As HomeSeerAPI.EnergyAPIModule.EnergyData In colEntries
                        If Not entry Is Nothing Then
                            ' A missing duration is filled in from the two timestamps, but only
                            ' when both are real dates rather than MinValue or MaxValue. For
                            ' example, a start of 10:00:00 and an end of 10:15:00 give 900
                            ' seconds. Convert.ToInt64 rounds fractional seconds to the nearest
                            ' whole number.
                            If entry.Duration = 0 Then
                                Try
                                    If entry.Amount_Start <> Date.MinValue AndAlso entry.Amount_Start <> Date.MaxValue AndAlso entry.Amount_End <> Date.MinValue AndAlso entry.Amount_End <> Date.MaxValue Then
                                        to_sec = entry.Amount_End.Subtract(entry.Amount_Start)
                                        ' This writes into the caller's entry object, so the
                                        ' caller sees the computed duration after the call
                                        ' returns.
                                        entry.Duration = Convert.ToInt64(to_sec.TotalSeconds)
                                    End If
                                Catch ex As Exception
                                    ' Do nothing, just use what's already present
                                End Try
                            End If

                            Dim SB As StringBuilder = New StringBuilder
                            SB.Append(sCmdPreface)
                            SB.Append(entry.dvRef.ToString(P) & ",")
                            SB.Append(Convert.ToInt32(entry.Direction).ToString(P) & ",")
                            SB.Append(entry.Amount.ToString(P) & ",")
                            SB.Append(DBDateQ(entry.Amount_Start) & ",")
                            SB.Append(DBDateQ(entry.Amount_End) & ",")
                            SB.Append(entry.Duration.ToString(P) & ",")


                            'Use the configured rate when no rate was supplied
                            If entry.Rate = 1.0F Or entry.Rate = 0.0F Then entry.Rate = gEnergyRatekwh
                            ' A rate of 1.0 or 0.0 counts as not supplied and is replaced by the
                            ' configured rate, and this also changes the caller's entry.
                            sSaveRate = entry.Rate.ToString(P)
                            ' Any comma is turned into a dot so a culture that writes decimals
                            ' with a comma cannot add an extra value to the VALUES list. For
                            ' example, "0,13" becomes "0.13".
                            SB.Append(sSaveRate.Replace(",", ".") & ",")
                            'rate




                            SB.Append(entry.UserCode.ToString(P))
                            SB.Append(");")

                            sQuery = SB.ToString
                            myCmd.CommandText = sQuery
                            myCmd.ExecuteNonQuery()

                        End If
                    Next

                    ' Commit runs only after every row has been inserted; the Return that follows
                    ' still passes through the Finally cleanup.
                    myTrans.Commit()

                    Return True

                Catch sqlex As SQLiteException
                    WriteMon("Error", "SQL Exception adding record(s) to the ENERGY database(" & Erl() & "): " & _
                        sqlex.Message & ", Code=" & sqlex.ErrorCode.ToString & " SQL=" & sQuery)
                    Return False

                Catch ex As Exception
                    WriteMon("Error", "Exception adding record(s) to the ENERGY database(" & Erl() & "): " & _
                    ex.Message & " SQL=" & sQuery)
                    Return False

                Finally
                    If myTrans IsNot Nothing Then myTrans.Dispose()
                    myCmd.Dispose()
                    connectionSource.Close()
                    connectionSource.Dispose()
                End Try
            End SyncLock
        End Function


        ''' <summary>
        ''' Rewrites every column of the device row except ParentRef, matching the row by dvRef. If
        ''' no row matches, the UPDATE changes nothing and the method still returns True.
        ''' </summary>
        Private Function UpdateEnergyRecord(ByRef E As EnergyMod.Energy) As Boolean
            If E Is Nothing Then Return False
            'CAN NOT UPDATE THE REF #!!!!!!!!

            fDEBUG_DATABASE("UpdateEnergyRecord(Ref=" & E.dvRef.ToString & ")")


            Dim connectionSource As SQLiteConnection = Nothing
            Dim myCmd As SQLiteCommand = Nothing

            SyncLock DBLock
                connectionSource = GetConnectionADODB(DBOpenMode.ReadWrite)
                If connectionSource Is Nothing Then
                    Return False
                End If

                Dim myTrans As SQLiteTransaction = Nothing

                Try
                    myCmd = connectionSource.CreateCommand

                    ' A transaction wraps the single UPDATE; if it throws, disposing the
                    ' uncommitted transaction in Finally rolls it back.
                    myTrans = connectionSource.BeginTransaction

                    Dim sQuery As New StringBuilder
                    sQuery.Append("UPDATE [Energy] SET ")
                    ' dvRef is set to the same value used in the WHERE clause, so the key itself
                    ' never changes.
                    sQuery.Append("[dvRef]=" & E.dvRef.ToString(P) & ",")

                    sQuery.Append("[Name]=" & DBTextQ(E.Name) & ",")
                    sQuery.Append("[Location]=" & DBTextQ(E.Location) & ",")
                    sQuery.Append("[Location2]=" & DBTextQ(E.Location2) & ",")
                    sQuery.Append("[DateAdded]=" & DBDateQ(E.DateAdded) & ",")
                    sQuery.Append("[EnergyType]=" & Convert.ToInt32(E.EnergyType).ToString(P))

                    sQuery.Append(" WHERE [dvRef]=" & E.dvRef.ToString(P))
                    sQuery.Append(";")

                    myCmd.CommandText = sQuery.ToString
                    myCmd.ExecuteNonQuery()

                    myTrans.Commit()
                    Return True

                Catch sqlex As SQLiteException
                    WriteMon("Error", "SQL Exception updating energy record in the ENERGY database: " & _
                        sqlex.Message & ", Code=" & sqlex.ErrorCode.ToString & ", Link=" & sqlex.HelpLink)
                    Return False

                Catch ex As Exception
                    WriteMon("Error", "Exception updating energy record in the ENERGY database: " & ex.Message)
                    Return False

                Finally
                    If myTrans IsNot Nothing Then myTrans.Dispose()
                    myCmd.Dispose()
                    connectionSource.Close()
                    connectionSource.Dispose()
                End Try
            End SyncLock

        End Function

        ''' <summary>
        ''' Returns the reading with the highest id, or Nothing when the table is empty or the query
        ''' fails. Errors are logged rather than thrown.
        ''' </summary>
        Public Function GetEnergyLast() As HomeSeerAPI.EnergyAPIModule.EnergyData

            Try
                Dim sSQLCmd As String
                sSQLCmd = "SELECT id, dvref, amount, duration, amount_start, amount_end, rate, usercode, direction " & _
                    "FROM EnergyData " & _
                   "ORDER BY id DESC LIMIT 1"

                Dim energyDatas As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData) = GetEnergyDataUtil(sSQLCmd)
                If energyDatas Is Nothing Then Return Nothing
                If energyDatas.Count = 0 Then Return Nothing
                Return energyDatas.Item(0)

            Catch ex As Exception
                WriteMon("Error", "Exception retrieving energy data last record, Exception=" & ex.Message)
                Return Nothing
            End Try
        End Function

        Public Function GetAllEnergyData() As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
            ' The start date of 4/1/1966 differs from the 1/1/1900 default, so the empty-result
            ' shortcut in GetEnergyDataMatch_byDate is skipped. The end date equals the default,
            ' so no end filter is added. The query run is SELECT * from [EnergyData] WHERE
            ' [Amount_Start] >= '1966-04-01 00:00:00' order by [Amount_Start].
            Return GetEnergyDataMatch_byDate("-1", #4/1/1966#, #12/31/2999#)
        End Function

        ''' <summary>
        ''' The default values act as "no filter" markers; VB date literals are month/day/year.
        ''' dvRef is a single ref or a comma-separated list. Results are ordered by Amount_Start,
        ''' and both date bounds are inclusive.
        ''' </summary>
        Public Function GetEnergyDataMatch_byDate(Optional ByVal dvRef As String = "-1", _
                                                    Optional ByVal StartDate As Date = #1/1/1900#, _
                                                    Optional ByVal EndDate As Date = #12/31/2999# _
                                                    ) As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)


            ' When no filter is given at all, an empty list is returned without querying, not
            ' Nothing and not the whole table. GetAllEnergyData is the way to fetch everything.
            If StartDate = #1/1/1900# And EndDate = #12/31/2999# And dvRef = "-1" Then
                Return New List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
            End If

            Dim sSQLSelect As String = ""


            Dim sSQLCmd As String = "SELECT * from [EnergyData]"
            Dim sSQLEnd As String = ""


            ' Each filter adds WHERE if it is the first one, or AND otherwise, so any mix of the
            ' three filters gives valid SQL.
            If StartDate <> #1/1/1900# Then
                If StringIsNullOrEmpty(sSQLEnd) Then
                    sSQLEnd = " WHERE "
                Else
                    sSQLEnd = sSQLEnd & " AND "
                End If
                sSQLEnd = sSQLEnd & "[Amount_Start] >= '" & StartDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            End If
            If EndDate <> #12/31/2999# Then
                If StringIsNullOrEmpty(sSQLEnd) Then
                    sSQLEnd = " WHERE "
                Else
                    sSQLEnd = sSQLEnd & " AND "
                End If
                sSQLEnd = sSQLEnd & "[Amount_End] <= '" & EndDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            End If
            If dvRef <> "-1" Then
                If StringIsNullOrEmpty(sSQLEnd) Then
                    sSQLEnd = " WHERE "
                Else
                    sSQLEnd = sSQLEnd & " AND "
                End If
                ' Every comma-separated part must parse as an Integer after trimming, or the
                ' method returns Nothing. This stops any text other than numbers from reaching the
                ' SQL. For example, "12,abc" returns Nothing.
                For Each refPart As String In dvRef.Split(","c)
                    Dim refId As Integer
                    If Not Integer.TryParse(refPart.Trim, refId) Then Return Nothing
                Next
                ' With a list, "12, 15" gives [dvRef] IN (12, 15); a single "12" gives [dvRef] =
                ' 12. The validated text is used as it was passed, spaces included.
                If dvRef.Contains(",") Then
                    sSQLEnd = sSQLEnd & "[dvRef] IN (" & dvRef.ToString(P) & ")"
                Else
                    sSQLEnd = sSQLEnd & "[dvRef] = " & dvRef.ToString(P)
                End If
            End If

            sSQLSelect = sSQLCmd & sSQLEnd & " order by [Amount_Start]"

            ' Query errors are logged together with the full statement, and Nothing is returned.
            ' Callers must tell Nothing (a failure or a bad ref) apart from an empty list (no
            ' filter given).
            Try
                Dim energyDatas As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData) = GetEnergyDataUtil(sSQLSelect)
                Return energyDatas
            Catch ex As Exception
                WriteMon("Error", "Exception retrieving energy data entries using statement: //" & sSQLSelect & "//, Exception=" & ex.Message)
                Return Nothing
            End Try

        End Function


    End Class
End Namespace
