' Stores and loads event groups in the SQLite table EventGroups. Each row holds a serialized group
' blob, the trimmed name, an upper-cased name used as the lookup key, and an object version. Every
' method opens its own connection through GetConnectionADODB and closes and disposes it in its
' Finally block. GetEventGroups loads every row into objects, and calls DeleteEventGroup to remove
' any row whose blob throws during deserialization. EventGroupUpdate only rewrites a row that
' already exists, matched by its upper-cased name.
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports Scheduler.Enums
Imports Scheduler.Database_Utils
Imports Scheduler.Global_Utils
Imports Scheduler.HomeSeerLibrary
Imports System.Data.SQLite
Imports System.Text
Imports Scheduler.Global_Vars2
Imports Scheduler.Global_Vars

Namespace AlvoTra
	Partial Friend Class AlvoTrabaseOld
		Friend DataBaseQ As List(Of SaveDBItem) = New List(Of SaveDBItem)

#Region "DB Locking"

		''' <summary>
		''' The mode passed to GetConnectionADODB. The methods here use Read for queries and
		''' ReadWrite for updates and deletes.
		''' </summary>
		Public Enum DBOpenMode As Integer
			Unknown = 0
			Read = 1
			ReadWrite = 2
			Exclusive = 3
		End Enum

		''' <summary>
		''' A three-way result, so a caller can tell a group that is absent from a lookup that
		''' failed.
		''' </summary>
		Public Enum enumExistsDB As Integer
			Yes = 0
			No = 1
			Error_Occurred = 2
		End Enum

		Private bWroteDBName As Boolean = False
		Private gDBFileNamePrev As String = ""
#End Region

		Private mDBFileName As String = ""
		Private ObjectVer As Double = 0
		Private colDeviceReSave As List(Of DeviceClass) = New List(Of DeviceClass)
		Private colEventReSave As List(Of EventClass) = New List(Of EventClass)
		Public BadEventsList As SortedList = New SortedList

		''' <summary>
		''' Serializes the group and overwrites its name, key, version and blob in the row whose
		''' GroupUCASE matches. The affected-row count is not checked, so it returns True after
		''' commit even when no row matched. It returns False for a null group or empty name, a
		''' missing connection, a serialization failure or an exception.
		''' </summary>
		Private Function EventGroupUpdate(ByRef Group As EventGroup) As Boolean
			Dim command As SQLiteCommand
			Dim connection As SQLiteConnection = Nothing
			Dim dbTrans As SQLiteTransaction
			Dim sSQL As StringBuilder
			Dim param0 As SQLiteParameter
			Dim bytes() As Byte = Nothing

			If Group Is Nothing Then Return False
			If StringIsNullOrEmpty(Group.Group) Then Return False

			fDEBUG_DATABASE("EventGroupUpdate(Group=" & Group.Group & ")")

			command = Nothing
			connection = GetConnectionADODB(DBOpenMode.ReadWrite, "")

			If connection Is Nothing Then
				Return False
			End If

			dbTrans = Nothing
			Try
				command = connection.CreateCommand()
				dbTrans = connection.BeginTransaction()

				param0 = New SQLiteParameter("@ByteArray")

				' Returning here leaves the transaction uncommitted. The Finally block disposes
				' it, and disposing an uncommitted transaction rolls it back.
				If Not SerializeObject(Group, bytes) Then Return False

				param0.DbType = DbType.Binary
				param0.Value = bytes

				sSQL = New StringBuilder
				sSQL.Append("UPDATE [EventGroups] SET ")
				sSQL.Append("[GroupUCASE]=")
				sSQL.Append("@GroupUCASE" & ",")
				sSQL.Append("[Group]=")
				sSQL.Append("@Group" & ",")
				sSQL.Append("[object_version]=")
				sSQL.Append(Group.Version.ToString(P) & ",")

				sSQL.Append("[object_data]=" & "@ByteArray")
				sSQL.Append(" WHERE [GroupUCASE]=" & "@GroupUCASE")
				sSQL.Append(";")

				command.CommandText = sSQL.ToString
				command.Parameters.Add(param0)
				' The key is the trimmed, upper-cased name, so " Lights " is stored as Group
				' "Lights" and GroupUCASE "LIGHTS". This makes lookups case-insensitive.
				command.Parameters.AddWithValue("@GroupUCASE", Group.Group.Trim.ToUpper)
				command.Parameters.AddWithValue("@Group", Group.Group.Trim)
				command.ExecuteNonQuery()

				dbTrans.Commit()

				Return True

			Catch ex As SQLiteException
				WriteMon("Error", "SQL Exception updating event group record in the database: " & ex.Message & ", Code=" & ex.ErrorCode.ToString & ", Link=" & ex.HelpLink, "", 0, "HomeSeer", 0, True)
				Return False
			Catch ex As Exception
				WriteMon("Error", "Exception updating event group record in the database: " & ex.Message, "", 0, "HomeSeer", 0, True)
				Return False
			Finally
				If Not dbTrans Is Nothing Then dbTrans.Dispose()
				command.Dispose()
				connection.Close()
				connection.Dispose()
			End Try
		End Function

		''' <summary>
		''' Returns Nothing when there is no connection, the table is empty or an exception escapes.
		''' Otherwise it returns an array of the groups that deserialized and have a non-empty name.
		''' Columns are matched by name, not by position.
		''' </summary>
		Private Function GetEventGroups() As EventGroup()
			fDEBUG_DATABASE("GetEventGroups called.")

			Dim connection As SQLiteConnection = Nothing
			Dim command As SQLiteCommand = Nothing
			Dim reader As SQLiteDataReader = Nothing
			Dim tmpVer As Double

			connection = GetConnectionADODB(DBOpenMode.Read, "")
			If connection Is Nothing Then Return Nothing

			Try
				Dim tmpEventGroup As EventGroup
				' The Version of a freshly constructed group is the version this code expects.
				' Each row's object_version is compared against it.
				Dim versionGroup As New EventGroup			'used to check the object_version
				Dim colGroups As New List(Of EventGroup)
				Dim sGroup As String
				Dim tmpArray() As Byte = Nothing
				Dim bVersionIssue As Boolean = False

				command = connection.CreateCommand
				command.CommandText = "select * from EventGroups"
				reader = command.ExecuteReader()

				If Not reader.HasRows() Then
					reader.Close()
					Return Nothing
				End If

				Do While reader.Read
					' Reset for each row so log messages name the current row. The name is only
					' known if the group column comes before object_data in the result set.
					sGroup = ""				'used for error logging
					tmpEventGroup = New EventGroup
					bVersionIssue = False
					For x As Integer = 0 To reader.FieldCount - 1
						Select Case reader.GetName(x).ToLower
							Case "group"
								ReadDB(sGroup, reader, x)

							Case "object_version"
								ReadDB(tmpVer, reader, x)
								' A version mismatch only wraps the blob read in its own handler.
								' If that read fails, the row is skipped with an error. If it
								' succeeds, the row is still deserialized as usual.
								If tmpVer <> versionGroup.Version Then
									bVersionIssue = True
								End If

							Case "object_data"
								If bVersionIssue Then
									Try
										ReadDB(tmpArray, reader, x)
									Catch ex As Exception
										If StringIsNullOrEmpty(sGroup) Then
											sGroup = "(Unknown)"
										End If
										fDEBUG_DATABASE("There is an event group with an unsupported version in the database - it will NOT be loaded! Group: " & sGroup)
										WriteMon("Error", "There is an event group with an unsupported version in the database - it will NOT be loaded! Group: " & sGroup, "#FF0000", 0, "GetEventGroups", 0, True)
										GoTo NextLoop
									End Try
								Else
									ReadDB(tmpArray, reader, x)
								End If

								' A missing or empty blob skips the row silently. The row stays in
								' the database.
								If tmpArray Is Nothing OrElse tmpArray.Length < 1 Then
									GoTo NextLoop
								End If

								Try
									' A False result logs a warning and skips the row, which is
									' left in the database.
									If Not DeSerializeObject(tmpArray, tmpEventGroup) Then
										WriteMon("Warning", "Unable to load event group, name: " & sGroup, "", 0, "HomeSeer", 0, True)
										tmpEventGroup = Nothing
										GoTo NextLoop
									End If
								Catch ex As Exception
									fDEBUG_DATABASE("Exception deserializing EventGroup from the database: " & ex.Message)
									WriteMon("Error", "Exception deserializing EventGroup from the database: " & ex.Message, "", 0, "HomeSeer", 0, True)
									tmpEventGroup = Nothing
									' When deserialization throws, the row is deleted by name
									' through a second ReadWrite connection while this reader is
									' still open. Any error from the delete is ignored. Exit For
									' ends the column loop with tmpEventGroup set to Nothing, so
									' the row is not added.
									If Not sGroup Is Nothing AndAlso Not String.IsNullOrEmpty(sGroup.Trim) Then
										Try
											DeleteEventGroup(sGroup)
										Catch exDelete As Exception

										End Try
									End If
									Exit For
								End Try
						End Select
					Next							'has an item for each column in the record

					'add the record to the collection
					If Not tmpEventGroup Is Nothing Then
						' Groups that deserialize without a name are dropped from the result.
						If Not StringIsNullOrEmpty(tmpEventGroup.Group) Then
							colGroups.Add(tmpEventGroup)
						End If
					End If
' The GoTo jumps land here, past the add step, and continue with the next row.
NextLoop:
				Loop							'read a row from the database

				reader.Close()
				Return colGroups.ToArray

			Catch ex As Exception
				fDEBUG_DATABASE("Exception in GetEventGroups: " & ex.Message)
				Return Nothing
			Finally
				command.Dispose()

				connection.Close()
				connection.Dispose()
			End Try
		End Function

		''' <summary>
		''' Matches on GroupUCASE, so "lights" finds a row stored as "Lights". An empty name, a
		''' missing connection or an exception all give Error_Occurred.
		''' </summary>
		Private Function EventGroupExistsInDB(GroupName As String) As enumExistsDB
			If StringIsNullOrEmpty(GroupName) Then Return enumExistsDB.Error_Occurred
			fDEBUG_DATABASE("EventGroupExistsInDB(Group=" & GroupName & ")")

			Dim connection As SQLiteConnection = Nothing
			Dim command As SQLiteCommand = Nothing
			Dim reader As SQLiteDataReader = Nothing

			connection = GetConnectionADODB(DBOpenMode.Read, "")
			If connection Is Nothing Then Return enumExistsDB.Error_Occurred

			Try
				command = connection.CreateCommand
				command.CommandText = "select * from EventGroups WHERE GroupUCASE = " & "@GroupUCASE"
				command.Parameters.AddWithValue("@GroupUCASE", GroupName.Trim.ToUpper)
				reader = command.ExecuteReader()

				If reader.HasRows Then
					reader.Close()
					Return enumExistsDB.Yes
				End If

				reader.Close()
				Return enumExistsDB.No
			Catch ex As Exception
				fDEBUG_DATABASE("Exception in EventGroupExistsInDB (Group=" & GroupName & "): " & ex.Message)
				Return enumExistsDB.Error_Occurred
			Finally
				command.Dispose()
				connection.Close()
				connection.Dispose()
			End Try
		End Function

		''' <summary>
		''' First deletes by the exact trimmed name in the Group column. If no row was removed, it
		''' retries on the upper-cased key. It returns True when either attempt deletes at least one
		''' row.
		''' </summary>
		Private Function DeleteEventGroup(GroupName As String) As Boolean
			If StringIsNullOrEmpty(GroupName) Then Return False
			If (gDebug And DebugFlags.DebugDatabase) = DebugFlags.DebugDatabase Then WriteDebugLog("DeleteEventGroup(Group=" & GroupName & ")", DebugFlags.DebugDatabase, False, False, False, False, False)
			Dim connection As SQLiteConnection = Nothing
			Dim command As SQLiteCommand = Nothing

			connection = GetConnectionADODB(DBOpenMode.ReadWrite, "")
			If connection Is Nothing Then Return False

			Try
				command = connection.CreateCommand
				command.CommandText = "DELETE from EventGroups where [Group] = " & "@Group"
				command.Parameters.AddWithValue("@Group", GroupName.Trim)
				If command.ExecuteNonQuery < 1 Then
					command.CommandText = "DELETE from EventGroups where [GroupUCASE] = " & "@GroupUCASE"
					' Clears the earlier @Group parameter so that only @GroupUCASE is bound for
					' the second statement.
					command.Parameters.Clear()
					command.Parameters.AddWithValue("@GroupUCASE", GroupName.Trim.ToUpper)
					If command.ExecuteNonQuery < 1 Then Return False
				End If
				Return True
			Catch ex As Exception
				fDEBUG_DATABASE("Exception in DeleteEventGroup (Group=" & GroupName & "): " & ex.Message)
				Return False
			Finally
				command.Dispose()
				connection.Close()
				connection.Dispose()
			End Try
		End Function

	End Class
End Namespace
