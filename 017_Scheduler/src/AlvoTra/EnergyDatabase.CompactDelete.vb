Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Data.SQLite
Imports System.Globalization
Imports HomeSeerAPI
Imports Newtonsoft.Json
Namespace AlvoTra
Partial Class EnergyDatabase
	'*******************************************************************************************************************
	'*    ENERGY Database processing calls
	'*      Table = Energy
	'*******************************************************************************************************************
	''' <summary>
	''' Walks the detail records and folds each run of matching device, direction and rate into one
	''' summary per Interval. Each summary is written when the next one begins, and the last when the walk ends.
	''' </summary>
	Private Function Compact_Energy_Data_Util(ByRef col As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData), Interval As TimeSpan) As Boolean
		'******************************************************************************************************************
		' PURPOSE: Perform the main compaction utility for Energy database detailed records
		' INPUT: 
		'       col As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData) : List of HS energy data records for device
		'       Interval As TimeSpan : Defines the compaction utility action that we want to perform ie sum per hour, day, etc.
		'       
		' RETURNS: True on success; false on failure
		'******************************************************************************************************************
		Dim NewRec As HomeSeerAPI.EnergyAPIModule.EnergyData = Nothing, ToDelete As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData) = Nothing
		Dim ED As HomeSeerAPI.EnergyAPIModule.EnergyData = Nothing
		Dim AddIt As Boolean = False

		Try
			' An empty or missing list is reported as failure, not as nothing to compact.
			If col Is Nothing Then Return False
			If col.Count < 1 Then Return False

			' Each record is compared only with the summary being built. To merge, records of one
			' device, direction and rate must be next to each other and in start order. A change
			' in any of those ends the current summary and starts a new one.
			For Each ED In col
				If ED Is Nothing Then Continue For
				If NewRec Is Nothing Then
					'* then this is the first record and all subsequent records are compared to this one.
					Compact_Energy_Data_Util_NewRecSet(NewRec, ED, Interval, ToDelete)
					Continue For
				End If
				'*    Begin the compaction and collection of data...do checks in order of most likely to allow bypass to the easiest to perform...
				If ED.dvRef <> NewRec.dvRef OrElse ED.Direction <> NewRec.Direction OrElse ED.Rate <> NewRec.Rate Then
					Compact_Energy_Data_Util_StartNew(NewRec, ED, Interval, ToDelete)
					Continue For
				End If

				'* ok the record seems to be in place, end the compaction
				'* the time range drives the compaction
				AddIt = False
				' Only records starting at or after the summary start can be merged. A record that
				' starts earlier always ends the current summary and starts a new one.
				If ED.Amount_Start.Subtract(NewRec.Amount_Start).Ticks >= 0 Then
					'* then this energy is after the beginning of our compaction field
					If NewRec.Amount_End.Subtract(ED.Amount_Start).Ticks >= 0 Then
						'* then this energy comes at or before the end of the compaction (new) field...thus we should add it
						AddIt = True
					ElseIf ED.Amount_End.Subtract(NewRec.Amount_End).Ticks >= 0 Then
						'* then this energy starts beyond the end of the compaction field...so it starts a new summary
						AddIt = False
					End If
				End If
				If AddIt = True Then
					Dim Reason As String = ""

					' A successful merge keeps the current summary open for the next record.
					If Compact_Energy_Data_Util_AddRec(NewRec, ED, ToDelete, Reason) Then
						Continue For
					Else
						' Compaction stops at the first merge failure. Summaries written before
						' this point stay in the database.
						WriteMon("Warning", "Stopping Energy database compaction due to error adding to the compact record: " & Reason, "", 0, "HomeSeer", 0, True)
						Return False
					End If
				End If
				' A record of the same group that falls outside the window ends the current
				' summary and starts a new one.
				Compact_Energy_Data_Util_StartNew(NewRec, ED, Interval, ToDelete)
			Next ED
			'* write the last summary being built
			If NewRec IsNot Nothing Then Compact_Energy_Data_Util_StartNew(NewRec, Nothing, Interval, ToDelete)

			Return True

		Catch ex As Exception
			WriteMon("Error", "Exception in main energy database compaction utility for Interval = " & Interval.ToString & ":=" & ex.Message, "", 0, "HomeSeer", 0, True)
			Return False
		End Try

	End Function
	Private Function Compact_Energy_Data_Util_AddRec(ByRef NewRec As HomeSeerAPI.EnergyAPIModule.EnergyData, ByRef ED As HomeSeerAPI.EnergyAPIModule.EnergyData, ByRef ToDelete As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData), ByRef Reason As String) As Boolean
		'******************************************************************************************************************
		' PURPOSE: add the indicated DATA record to the main compacted record already being built
		' INPUT: 
		' NewRec: ByRef HomeSeerAPI.EnergyAPIModule.EnergyData :  record that is the new compacted set being built
		' ED: ByRef HomeSeerAPI.EnergyAPIModule.EnergyData   : Record to be added to the compacted set being built
		' ToDelete: ByRef List(of HomeSeerAPI.EnergyAPIModule.EnergyData) : List of records that we have already added to the compacted set....they will need to be deleted
		' Reason: ByRef String - High level indication of reason for failure
		' RETURNS: True on success; False on failure
		'******************************************************************************************************************
		Reason = ""
		Try
			If NewRec Is Nothing Then
				Reason = "NewRec is Nothing"
				Return False
			End If

			If NewRec.Amount_Start = Date.MinValue Then
				Reason = "NewRec.Amount_Start is Date.MinValue"
				Return False
			End If
			If NewRec.Amount_End = Date.MinValue Then
				Reason = "NewRec.Amount_End is Date.MinValue"
				Return False
			End If
			If NewRec.dvRef < 1 Then
				Reason = "NewRec.dvRef < 1"
				Return False
			End If
			' A missing delete list is created here so the merged record can always be recorded.
			If ToDelete Is Nothing Then ToDelete = New List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
			'* now do the class and subclass check, whereby both must match...that is if one of them does not match then we stop
			'* update #2 - which if we end the new record whenever the direction changes then we shouldn't need this check but leave in for now
			If NewRec.Direction <> ED.Direction Then
				Reason = "NewRec.Direction <> ED.Direction"
				Return False
			End If
			If NewRec.Rate <> ED.Rate Then
				Reason = "NewRec.Rate <> ED.Rate"
				Return False
			End If
			If NewRec.dvRef <> ED.dvRef Then
				Reason = "NewRec.dvRef <> ED.dvRef"
				Return False
			End If
			'*   Found it...add the energy to the new record and delete the old record
			NewRec.Amount += ED.Amount
			'*     average out the rate info if set
			If NewRec.Rate = 0 Then
				NewRec.Rate = ED.Rate
			ElseIf ED.Rate <> 0 Then
				NewRec.Rate = (NewRec.Rate + ED.Rate) / 2
			End If
			If ED.Duration = 0 Then
				'*  then maybe we can create it from the info we have?
				Try
					' Unset or maximum bounds leave Duration at 0, and the record then adds
					' nothing to the summary duration.
					If ED.Amount_Start <> Date.MinValue AndAlso ED.Amount_Start <> Date.MaxValue AndAlso
					   ED.Amount_End <> Date.MinValue AndAlso ED.Amount_End <> Date.MaxValue Then
						Dim Span As TimeSpan = ED.Amount_End.Subtract(ED.Amount_Start)
						' Duration is kept in seconds. Convert.ToInt64 rounds half to even, so
						' 59.5 s becomes 60 and a 90 minute span becomes 5400. An end before the
						' start gives a negative duration.
						ED.Duration = System.Convert.ToInt64(Span.TotalSeconds)
					End If
				Catch ex As Exception

				End Try
			End If
			NewRec.Duration += ED.Duration
			' The first non-zero user code found in the group is kept.
			If NewRec.UserCode = 0 AndAlso ED.UserCode <> 0 Then NewRec.UserCode = ED.UserCode
			ToDelete.Add(ED)

			Reason = ""
			Return True
		Catch ex As Exception
			WriteMon("Error", "Exception adding energy detail to a new compact record: " & ex.Message, "", 0, "HomeSeer", 0, True)
			Reason = ex.Message
		End Try
		Return False

	End Function
	''' <summary>
	''' Writes the current summary, replacing the detail rows inside its window, then starts the
	''' next summary from ED.
	''' </summary>
	Private Sub Compact_Energy_Data_Util_StartNew(ByRef NewRec As HomeSeerAPI.EnergyAPIModule.EnergyData, ByRef ED As HomeSeerAPI.EnergyAPIModule.EnergyData, ByRef Interval As TimeSpan, ByRef ToDelete As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData))
		'******************************************************************************************************************
		' PURPOSE: Write the NewRec compacted record to the database and then start a new compacted record from ED
		' INPUT: 
		' NewRec: ByRef HomeSeerAPI.EnergyAPIModule.EnergyData :  record that is the new compacted set being built
		' ED: ByRef HomeSeerAPI.EnergyAPIModule.EnergyData   : Record to be added to the compacted set being built
		' Interval: ByRef TimeSpan - this defines the amount of time over which we are compacting the detail
		' ToDelete: ByRef List(of HomeSeerAPI.EnergyAPIModule.EnergyData) : List of records that we have already added to the compacted set....they will need to be deleted
		'******************************************************************************************************************
		Dim cnt As Integer = 0

		Try
			'*       Now start a new record to trace energy until we find a new period
			'*       first stuff the old record into the database
			If NewRec IsNot Nothing Then
				' An unusable summary returns here before NewRecSet, so ED does not start a new
				' summary and NewRec is left as it was.
				If NewRec.Amount_Start = Date.MinValue Then Return
				If NewRec.Amount_End = Date.MinValue Then Return
				If NewRec.dvRef < 1 Then Return
				Dim tList As New List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
				tList.Add(NewRec)
				If ToDelete IsNot Nothing Then
					If ToDelete.Count > 0 Then
						' This delete must run before AddDataRecords. The new summary lies inside
						' its own window and would match this delete, so reversing the order would
						' remove the summary just written.
						cnt = DeleteEnergyDetail_CompactUtil(NewRec.Amount_Start, NewRec.Amount_End, NewRec.dvRef, NewRec.Direction)  '* remove any previously compacted entries to avoid duplication
					End If
				End If
				Dim reason As String = ""
				' cnt is also 0 when no delete was run because ToDelete was empty. In that case
				' the warnings are logged too.
				If cnt = 0 Then
					reason = "Failed to remove energy database detail records prior to adding a compacted record result. Expected to remove "
					reason &= "approximately " & ToDelete.Count.ToString & " records for device Ref=" & NewRec.dvRef.ToString
					WriteMon("Error", reason, "", 0, "HomeSeer", 0, True)
					reason = "Compacted record to be added has Amount=" & NewRec.Amount.ToString & "W, Starting " & NewRec.Amount_Start.ToString
					reason &= ", Ending " & NewRec.Amount_End.ToString & ", " & NewRec.Direction.ToString & " at rate " & NewRec.Rate.ToString
					reason &= ", for a " & NewRec.Device.ToString & " device with a user code (optional) of " & NewRec.UserCode.ToString
					WriteMon("Warning", reason, "", 0, "HomeSeer", 0, True)
					WriteMon("Warning", "The above record may have duplicate entries in the database for the detail!", "", 0, "HomeSeer", 0, True)
				End If
				If AddDataRecords(tList) = False Then
					reason = "Failed to ADD energy database compacted detail record. "
					reason &= "Record for device Ref=" & NewRec.dvRef.ToString
					WriteMon("Error", reason, "", 0, "HomeSeer", 0, True)
					reason = "Compacted record (failure) has Amount=" & NewRec.Amount.ToString & "W, Starting " & NewRec.Amount_Start.ToString
					reason &= ", Ending " & NewRec.Amount_End.ToString & ", " & NewRec.Direction.ToString & " at rate " & NewRec.Rate.ToString
					reason &= ", for a " & NewRec.Device.ToString & " device with a user code (optional) of " & NewRec.UserCode.ToString
					WriteMon("Error", reason, "", 0, "HomeSeer", 0, True)

				End If

			End If
			Compact_Energy_Data_Util_NewRecSet(NewRec, ED, Interval, ToDelete)

		Catch ex As Exception
			WriteMon("Error", "Exception in Energy database compact utility (StartNew): " & ex.Message, "", 0, "HomeSeer", 0, True)
		End Try

	End Sub
	''' <summary>
	''' Starts a summary from ED covering one Interval from ED's start, and resets the delete list
	''' to hold only ED.
	''' </summary>
	Private Sub Compact_Energy_Data_Util_NewRecSet(ByRef NewRec As HomeSeerAPI.EnergyAPIModule.EnergyData, ByRef ED As HomeSeerAPI.EnergyAPIModule.EnergyData, ByRef Interval As TimeSpan, ByRef ToDelete As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData))
		'******************************************************************************************************************
		' PURPOSE: Set the new record to the value indicated, the values that are set include similar Unit, Class,
		'          SubClass and Direction, VoltageClass and ParamKey, etc.
		' INPUT: 
		' NewRec: ByRef HomeSeerAPI.EnergyAPIModule.EnergyData :  record that is the new compacted set being built
		' ED: ByRef HomeSeerAPI.EnergyAPIModule.EnergyData   : Record to be added to the compacted set being built
		' Interval: ByRef TimeSpan - this defines the amount of time over which we are compacting the detail
		' ToDelete: ByRef List(of HomeSeerAPI.EnergyAPIModule.EnergyData) : List of records that we have already added to the compacted set....they will need to be deleted
		'******************************************************************************************************************
		Try
			' An unusable ED leaves NewRec and ToDelete unchanged, so later records are still
			' compared with the previous summary.
			If ED Is Nothing Then Return
			If ED.Amount_Start = Date.MinValue Then Return
			If ED.Amount_End = Date.MinValue Then Return
			If ED.dvRef < 1 Then Return
			NewRec = New HomeSeerAPI.EnergyAPIModule.EnergyData(ED.Direction)
			NewRec.Amount = ED.Amount
			If ED.Duration = 0 Then
				Try
					' Any conversion failure is swallowed and Duration stays 0.
					ED.Duration = System.Convert.ToInt64(ED.Amount_End.Subtract(ED.Amount_Start).TotalSeconds)
				Catch ex As Exception

				End Try
			End If
			NewRec.Duration = ED.Duration
			NewRec.Amount_Start = ED.Amount_Start
			Dim dt As Date
			' Any interval whose whole-day part is 30 is treated as a calendar month, whatever its
			' hours. The end is one millisecond before the first of the next month, so a start
			' mid-month gives an end at the last millisecond of that same month.
			If Interval.Days = 30 Then
				'*  We are summing by month, remember the date is the END of the interval
				dt = NewRec.Amount_Start.AddMonths(1)
				' Building the date from year and month drops the day and time, giving midnight on
				' the first of the next month.
				dt = New Date(dt.Year, dt.Month, 1)
				dt = dt.Subtract(New TimeSpan(0, 0, 0, 0, 1))                                   '*  Make the end date 1 ms less than this day
			Else
				dt = NewRec.Amount_Start.Add(Interval)
			End If
			NewRec.Amount_End = dt
			NewRec.Device = ED.Device
			NewRec.dvRef = ED.dvRef
			NewRec.Rate = ED.Rate
			NewRec.UserCode = ED.UserCode
			'*    will use the list of energy to drop when we compact soon
			ToDelete = New List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
			' The first record of each summary is listed as well, so every detail row folded into
			' it is tracked.
			ToDelete.Add(ED)
		Catch ex As Exception
			WriteMon("Error", "Exception in Energy database compact utility (NewRec Set): " & ex.Message, "", 0, "HomeSeer", 0, True)
		End Try

	End Sub
	Public Function DeleteEnergyDetail(EarlierThan As Date) As Integer
		'********************************************************************************************
		' DeleteEnergyDetail - deletes the records from the energy database EnergyData table
		'   that are earlier than the indicated date.
		' INPUT: EarlierThan As Date - designates the cutoff point for records deletion
		' RETURNS: returns -1 on failure; 0 or greater number of records deleted from database on success
		'********************************************************************************************
		If (gDebug And Enums.eDebugLevel.ddDatabase) = Enums.eDebugLevel.ddDatabase Then
			WriteDebugLog("DeleteEnergy(Date=" & EarlierThan.ToString & ")", Enums.eDebugLevel.ddDatabase, False, False, False, False, False)
		End If

		Dim conn As SQLiteConnection = Nothing
		Dim m_Command As SQLiteCommand = Nothing
		' Every call here opens its own connection inside DBLock, so these database operations run
		' one at a time.
		SyncLock DBLock
			conn = GetConnectionADODB(DBOpenMode.ReadWrite)
			If conn Is Nothing Then Return -1
			Try
				m_Command = conn.CreateCommand
				m_Command.CommandText = "DELETE from [EnergyData] where [Amount_Start] < @EarlierThan"
				' SQLite compares these values as text. Stored dates must use the same fixed-width
				' layout for text order to match time order.
				m_Command.Parameters.AddWithValue("@EarlierThan", EarlierThan.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
				Return m_Command.ExecuteNonQuery
			Catch Ex As Exception
				WriteMon("Error", "Delete (Energy/Date) Error: " & Ex.Message, "", 0, "HomeSeer", 0, True)
				Return -1
			Finally
				m_Command.Dispose()
				conn.Close()
				conn.Dispose()
			End Try
		End SyncLock
	End Function
	''' <summary>
	''' The success path has no Return statement, so the function yields 0 whatever the number of
	''' rows deleted. Only failure gives -1.
	''' </summary>
	Public Function DeleteEnergyDetail(EarlierThan As Date, dvRef As Integer) As Integer
		'********************************************************************************************
		' DeleteEnergy - deletes the records from the energy database EnergyData table
		'   that are earlier than the indicated date for the specific device reference ID
		' INPUT: dvRef - the device reference ID to be removed; EarlierThan As Date - designates the cutoff point for records deletion
		' RETURNS: returns -1 on failure; 0 on success
		'********************************************************************************************
		If (gDebug And Enums.eDebugLevel.ddDatabase) = Enums.eDebugLevel.ddDatabase Then
			WriteDebugLog("DeleteEnergy(Date=" & EarlierThan.ToString & ", dvRef=" & dvRef.ToString & ")", Enums.eDebugLevel.ddDatabase, False, False, False, False, False)
		End If

		Dim conn As SQLiteConnection = Nothing
		Dim m_Command As SQLiteCommand = Nothing
		SyncLock DBLock
			conn = GetConnectionADODB(DBOpenMode.ReadWrite)
			If conn Is Nothing Then Return -1
			Try
				m_Command = conn.CreateCommand
				m_Command.CommandText = "DELETE from [EnergyData] where [Amount_Start] < @EarlierThan AND [dvRef] = @dvRef"
				m_Command.Parameters.AddWithValue("@EarlierThan", EarlierThan.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
				m_Command.Parameters.AddWithValue("@dvRef", dvRef)
				m_Command.ExecuteNonQuery()
			Catch Ex As Exception
				WriteMon("Error", "Delete (Energy/Date/Ref) Error: " & Ex.Message, "", 0, "HomeSeer", 0, True)
				Return -1
			Finally
				m_Command.Dispose()
				conn.Close()
				conn.Dispose()
			End Try
		End SyncLock
	End Function
	''' <summary>
	''' Both window bounds are inclusive, and only rows lying wholly inside the window are removed.
	''' </summary>
	Public Function DeleteEnergyDetail_CompactUtil(StartDate As Date, EndDate As Date, dvRef As Integer, Direction As HomeSeerAPI.EnergyAPIModule.enumEnergyDirection) As Integer
		'********************************************************************************************
		' DeleteEnergyDetail_CompactUtil - deletes the records from the energy database EnergyData table
		'   that are after the indicated starting date and before the indicated ending date and for the 
		'   specified direction
		' INPUT: StartTime, EndDate as Date - range of dates over which records are to be considered for deletion
		'        dvRef As Integer - device ID number for which records are to be considered
		'        Direction As enumEnergyDirection - energy direction (in or out) for which records are to be deleted
		' RETURNS: returns -1 on failure; 0 or greater number of records deleted from database on success
		'********************************************************************************************
		If (gDebug And Enums.eDebugLevel.ddDatabase) = Enums.eDebugLevel.ddDatabase Then
			WriteDebugLog("DeleteEnergyDetail_Compact" & "(Start=" & StartDate.ToString & ", End=" & EndDate.ToString & ", dvRef=" & dvRef.ToString &
						  ", Direction=" & Direction.ToString & ")", Enums.eDebugLevel.ddDatabase, False, False, False, False, False)
		End If
		Dim connection As SQLiteConnection = Nothing
		Dim command As SQLiteCommand = Nothing
		SyncLock DBLock
			connection = GetConnectionADODB(DBOpenMode.ReadWrite)
			If connection Is Nothing Then Return -1
			Try
				command = connection.CreateCommand
				command.CommandText = "DELETE from [EnergyData] where [Amount_Start] >= @StartDate AND " &
					"[Amount_End] <= @EndDate" &
					" AND [Direction] = @Direction" &
					" AND [dvRef] = @dvRef"
				command.Parameters.AddWithValue("@StartDate", StartDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
				' The format keeps whole seconds only, so a month end of 23:59:59.999 is matched
				' as 23:59:59. Rows ending within that last second fall outside the delete.
				command.Parameters.AddWithValue("@EndDate", EndDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
				' Direction is stored as its integer enum value.
				command.Parameters.AddWithValue("@Direction", CInt(Direction))
				command.Parameters.AddWithValue("@dvRef", dvRef)
				Return (command.ExecuteNonQuery)
			Catch Ex As Exception
				WriteMon("Error", "Delete (Energy/Date/Date/Ref/Direction) Error: " & Ex.Message, "", 0, "HomeSeer", 0, True)
				Return -1
			Finally
				command.Dispose()
				connection.Close()
				connection.Dispose()
			End Try
		End SyncLock
	End Function
	''' <summary>
	''' Removes both detail and master rows for the device. The result is True even when no rows
	''' matched.
	''' </summary>
	Public Function DeleteEnergy(dvRef As Integer) As Boolean
		'********************************************************************************************
		' DeleteEnergy - deletes the records from the energy database EnergyData and Energy tables
		'   that are for the indicated device reference ID
		' INPUT: dvRef - the specific device reference ID to be removed
		' RETURNS: returns False on failure; True for records deleted from database on success
		'********************************************************************************************
		fDEBUG_DATABASE("DeleteEnergy(dvRef=" & dvRef.ToString & ")")

		Dim conn As SQLiteConnection = Nothing
		Dim m_Command As SQLiteCommand = Nothing
		SyncLock DBLock
			conn = GetConnectionADODB(DBOpenMode.ReadWrite)
			If conn Is Nothing Then Return False
			Try
				m_Command = conn.CreateCommand
				' The same dvRef parameter serves both statements. Detail rows are removed before
				' the master row.
				m_Command.Parameters.AddWithValue("@dvRef", dvRef)
				m_Command.CommandText = "DELETE from [EnergyData] where [dvRef] = @dvRef"
				Dim n1 As Integer = m_Command.ExecuteNonQuery
				m_Command.CommandText = "DELETE from [Energy] where [dvRef] = @dvRef"
				Dim ret As Integer = m_Command.ExecuteNonQuery
				fDEBUG_DATABASE("Energy database Delete removed " & ret.ToString & " Master record and " & n1.ToString & " detail records for device with reference " & dvRef.ToString)
				Return True
			Catch Ex As Exception
				WriteMon("Error", "Delete (Energy(all)/dvRef) Error: " & Ex.Message, "", 0, "HomeSeer", 0, True)
				Return False
			Finally
				m_Command.Dispose()
				conn.Close()
				conn.Dispose()
			End Try
		End SyncLock
	End Function
	Public Function GetAllEnergy() As List(Of EnergyMod.Energy)
		'********************************************************************************************
		' GetAllEnergy - gets all of the master records from the 'Energy' database table and returns
		' them in a list
		' INPUT: none
		' RETURNS: returns List(of Energy) upon success, Nothing on failure
		'********************************************************************************************
		Dim e As New EnergyMod.Energy
		Dim conn As SQLiteConnection = Nothing
		Dim m_Command As SQLiteCommand = Nothing
		Dim r As SQLiteDataReader = Nothing
		Dim col As New List(Of EnergyMod.Energy)
		SyncLock DBLock
			conn = GetConnectionADODB(DBOpenMode.Read)
			If conn Is Nothing Then Return Nothing
			Try
				m_Command = conn.CreateCommand
				m_Command.CommandText = "SELECT * FROM [Energy]"
				r = m_Command.ExecuteReader
				If r.HasRows Then
					Do While r.Read
						For i As Integer = 0 To r.FieldCount - 1

							' Columns are matched by lower-cased name and unknown columns are
							' ignored, so column order in the table does not matter.
							Select Case r.GetName(i).ToLower
								Case "dvref" : ReadDB(e.dvRef, r, i)
								Case "name" : ReadDB(e.Name, r, i)
								Case "location" : ReadDB(e.Location, r, i)
								Case "location2" : ReadDB(e.Location2, r, i)
								Case "dateadded" : ReadDB(e.DateAdded, r, i)
								Case "energytype"
									Dim ret As Integer
									ReadDB(ret, r, i)
									e.EnergyType = CType(ret, HomeSeerAPI.EnergyAPIModule.enumEnergyDevice)
							End Select
						Next
						col.Add(e)
						' A fresh instance is needed for each row. Otherwise every list entry
						' would be the same object holding the last row.
						e = New EnergyMod.Energy
					Loop
					r.Close()
					Return col
				Else
					r.Close()
				End If
				' An empty table returns Nothing rather than an empty list, so callers must check
				' for Nothing.
				Return Nothing
			Catch x As Exception
				WriteMon("Error", "Failed to retrieve ALL Energy records: " & x.Message, "", 0, "HomeSeer", 0, True)
				Return Nothing
			Finally
				m_Command.Dispose()
				conn.Close()
				conn.Dispose()
			End Try
		End SyncLock
	End Function
	Public Function GetEnergy_Ref(dvRef As Integer) As EnergyMod.Energy
		'********************************************************************************************
		' GetEnergyRef - gets the first record that has the indicate device referece ID
		' INPUT: dvRef - the device reference ID for which the record is sought
		' RETURNS: returns Energy() upon success, nothing if not found
		'********************************************************************************************
		Dim e As New EnergyMod.Energy
		Dim conn As SQLiteConnection = Nothing
		Dim m_Command As SQLiteCommand = Nothing
		Dim r As SQLiteDataReader = Nothing
		SyncLock DBLock
			conn = GetConnectionADODB(DBOpenMode.Read)
			If conn Is Nothing Then Return Nothing
			Try
				m_Command = conn.CreateCommand
				' LIMIT 1 means the read loop runs at most once. When more than one master record
				' exists, which row is returned is not defined.
				m_Command.CommandText = "SELECT * FROM [Energy] WHERE [dvRef] = @dvRef LIMIT 1"
				m_Command.Parameters.AddWithValue("@dvRef", dvRef)
				r = m_Command.ExecuteReader
				If r.HasRows Then
					Do While r.Read
						For i As Integer = 0 To r.FieldCount - 1

							Select Case r.GetName(i).ToLower
								Case "dvref" : ReadDB(e.dvRef, r, i)
								Case "name" : ReadDB(e.Name, r, i)
								Case "location" : ReadDB(e.Location, r, i)
								Case "location2" : ReadDB(e.Location2, r, i)
								Case "dateadded" : ReadDB(e.DateAdded, r, i)
								Case "energytype"
									Dim ret As Integer
									ReadDB(ret, r, i)
									e.EnergyType = CType(ret, HomeSeerAPI.EnergyAPIModule.enumEnergyDevice)
							End Select
						Next
					Loop
					r.Close()
					Return e
				Else
					r.Close()
				End If
				Return Nothing
			Catch x As Exception
				WriteMon("Error", "Failed to retrieve Energy record for device with reference ID=" & dvRef.ToString & " : " & x.Message, "", 0, "HomeSeer", 0, True)
				Return Nothing
			Finally
				m_Command.Dispose()
				conn.Close()
				conn.Dispose()
			End Try
		End SyncLock
	End Function
End Class
End Namespace
