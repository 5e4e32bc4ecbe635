' Stores device records in a SQLite Devices table and reads them back, and also saves events.
' Adding or updating a device turns it into a store object and serializes that to bytes. The bytes
' go into a blob column next to plain columns. Each write either runs on a command the caller
' passes in, inside the caller's transaction, or opens its own connection and transaction. Loading
' walks every row and picks a deserialization route from the stored object_version; refs that fail
' to load go into BadDevices, and older-version devices go into a shared re-save list. Existence
' checks return Yes, No or Error_Occurred, so the event save path can choose insert or update and
' write nothing when the check fails.
Imports System.Data.SQLite

Namespace AlvoTra
    Partial Friend Class AlvoTrabaseOld

#Region "Private Variables"
        ''' <summary>
        ''' Refs of device rows that could not be deserialized. It is created on first use by
        ''' SQLReader_Device and only added to, with no duplicate check, so a ref can appear more
        ''' than once if rows are read repeatedly.
        ''' </summary>
        Friend BadDevices As List(Of Integer)

#End Region

#Region "Database Device Object Functions"
        ''' <summary>
        ''' Inserts one device row. If SQLcommand is Nothing, the function opens its own read/write
        ''' connection and transaction, commits on success and disposes everything in Finally.
        ''' Otherwise it only executes on the given command and leaves commit and disposal to the
        ''' caller. Any failure returns False, and errors are logged with the device ref.
        ''' </summary>
        Private Function DeviceAdd(ByRef dv As Classes.DeviceClass, ByRef SQLcommand As SQLiteCommand) As Boolean
            If dv Is Nothing Then Return False
            Dim tSQLConn As SQLiteConnection = Nothing 'When nothing, will open a new connection, otherwise it will use the passed object.
            Dim tSQLTrans As SQLiteTransaction = Nothing
            Dim ConnOpened As Boolean = False
            Dim DevRef As Integer
            ' The connection is opened outside the Try, so a failed open returns False before
            ' Finally could touch a null connection.
            If SQLcommand Is Nothing Then
                ConnOpened = True
                tSQLConn = GetConnectionADODB(DBOpenMode.ReadWrite, "")
                If tSQLConn Is Nothing Then Return False
            End If
            Try
                ' The ref is captured first so both exception handlers can report which device
                ' failed.
                DevRef = dv.HSRef
                If ConnOpened Then
                    SQLcommand = tSQLConn.CreateCommand
                    tSQLTrans = tSQLConn.BeginTransaction
                End If
                Dim paramObj As New SQLiteParameter("@ByteArray")
                Dim objByteArray As Byte() = Nothing
                Dim dbs As clsDBStoreV2 = Nothing
                dbs = DeviceToDBStoreV2(dv)
                ' An early Return inside the Try still runs Finally. With a private connection,
                ' the transaction is disposed without Commit, so nothing is written.
                If dbs Is Nothing Then Return False
                ' Store objects with fewer than 7 named entries are rejected before any SQL runs.
                If dbs.NamedCount < 7 Then Return False

                If Not SerializeObject(dbs, objByteArray) Then Return False
                paramObj.DbType = DbType.Binary
                paramObj.Value = objByteArray

                Dim sql As New Text.StringBuilder
                sql.Append("INSERT INTO [Devices] (")
                sql.Append("[ref],")
                sql.Append("[name],")
                sql.Append("[location],")
                sql.Append("[location2],")
                sql.Append("[Last_Change],")
                sql.Append("[devValue],")
                sql.Append("[devString],")
                sql.Append("[object_version],")
                sql.Append("[object_data]")
                sql.Append(") VALUES (")
                sql.Append(dv.HSRef.ToString(P) & ",")
                sql.Append(DBTextQ(dv.HSName) & ",")
                sql.Append(DBTextQ(dv.HSLocation) & ",")
                sql.Append(DBTextQ(dv.HSLocation2) & ",")
                ' The change time is written as text in year-month-day hour:minute:second order,
                ' so it sorts correctly as a string.
                sql.Append("'" & Format(dv.HSLast_Change, "yyyy-MM-dd HH:mm:ss") & "',")
                sql.Append(dv.HSdevValue.ToString(P) & ",")
                sql.Append(DBTextQ(dv.HSdevString) & ",")
                ' The stored version 101 is what SQLReader_Device later checks. It is above 99, so
                ' the row is read as a store object, and above 100, so clsDBStoreV2 and
                ' DBStoreToDeviceV2 are used.
                sql.Append("101" & ",")
                ' Only the serialized bytes go in as a bound binary parameter; the other values
                ' are placed straight into the SQL text.
                sql.Append("@ByteArray")
                sql.Append(");")

                SQLcommand.CommandText = sql.ToString
                SQLcommand.Parameters.Add(paramObj)
                SQLcommand.ExecuteNonQuery()

                ' Commit happens only for a transaction this call opened. With a caller's command,
                ' the write becomes durable only when the caller commits.
                If ConnOpened Then tSQLTrans.Commit()
                Return True
            Catch sex As System.Data.SQLite.SQLiteException
                WriteMon("Error", "SQL Exception adding device record (Ref=" & DevRef.ToString & ") to the database: " & sex.Message & ", Code=" & sex.ErrorCode.ToString & ", Link=" & sex.HelpLink, "", 0, "HomeSeer", 0, True)
                Return False
            Catch ex As Exception
                WriteMon("Error", "Exception adding device record (Ref=" & DevRef.ToString & ") to the database: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            Finally
                ' Cleanup only runs for a connection this call opened, so a caller's command stays
                ' usable after the call.
                If ConnOpened Then
                    If tSQLTrans IsNot Nothing Then tSQLTrans.Dispose()
                    SQLcommand.Dispose()
                    tSQLConn.Close()
                    tSQLConn.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Rewrites an existing device row in place, matched by ref, using the same serialization,
        ''' version number and connection-ownership rules as DeviceAdd. If no row has that ref, the
        ''' UPDATE affects nothing and the function still returns True.
        ''' </summary>
        Private Function DeviceUpdate(ByRef dv As Classes.DeviceClass, ByRef SQLcommand As SQLiteCommand) As Boolean
            If dv Is Nothing Then Return False
            Dim tSQLConn As SQLiteConnection = Nothing 'When nothing, will open a new connection, otherwise it will use the passed object.
            Dim tSQLTrans As SQLiteTransaction = Nothing
            Dim ConnOpened As Boolean = False
            ' The builder is declared outside the Try so the SQL exception handler can log the
            ' full statement that failed.
            Dim sql As New Text.StringBuilder
            If SQLcommand Is Nothing Then
                ConnOpened = True
                tSQLConn = GetConnectionADODB(DBOpenMode.ReadWrite, "")
                If tSQLConn Is Nothing Then Return False
            End If
            Try
                If ConnOpened Then
                    SQLcommand = tSQLConn.CreateCommand
                    tSQLTrans = tSQLConn.BeginTransaction
                End If
                Dim paramObj As New SQLiteParameter("@ByteArray")
                Dim objByteArray As Byte() = Nothing
                Dim dbs As clsDBStoreV2 = Nothing
                dbs = DeviceToDBStoreV2(dv)
                If dbs Is Nothing Then Return False
                If dbs.NamedCount < 7 Then Return False

                If Not SerializeObject(dbs, objByteArray) Then Return False
                paramObj.DbType = DbType.Binary
                paramObj.Value = objByteArray

                sql.Append("UPDATE [Devices] SET ")
                sql.Append("[ref]=")
                sql.Append(dv.HSRef.ToString(P) & ",")
                sql.Append("[name]=")
                sql.Append(DBTextQ(dv.HSName) & ",")
                sql.Append("[location]=")
                sql.Append(DBTextQ(dv.HSLocation) & ",")
                sql.Append("[location2]=")
                sql.Append(DBTextQ(dv.HSLocation2) & ",")
                sql.Append("[Last_Change]=")
                sql.Append("'" & Format(dv.HSLast_Change, "yyyy-MM-dd HH:mm:ss") & "',")
                sql.Append("[devValue]=")
                sql.Append(dv.HSdevValue.ToString(P) & ",")
                sql.Append("[devString]=")
                sql.Append(DBTextQ(dv.HSdevString) & ",")
                sql.Append("[object_version]=")
                sql.Append("101" & ",")
                sql.Append("[object_data]=@ByteArray")
                ' The SET list also assigns [ref], but to the same value used in the WHERE clause,
                ' so the key never changes.
                sql.Append(" WHERE [ref]=" & dv.HSRef.ToString(P))
                sql.Append(";")

                ' A command the caller passes in may still carry parameters from an earlier
                ' statement. Clearing them means only this call's @ByteArray is bound.
                SQLcommand.Parameters.Clear()
                SQLcommand.CommandText = sql.ToString
                SQLcommand.Parameters.Add(paramObj)
                SQLcommand.ExecuteNonQuery()

                If ConnOpened Then tSQLTrans.Commit()
                Return True
            Catch sex As System.Data.SQLite.SQLiteException
                WriteMon("Error", "SQL Exception updating device record in the database: " & sex.Message & ", Code=" & sex.ErrorCode.ToString & ", Link=" & sex.HelpLink, "", 0, "HomeSeer", 0, True)
                WriteMon("Error", "SQL Exception : " & sql.ToString, "", 0, "HomeSeer", 0, True)
                Return False
            Catch ex As Exception
                WriteMon("Error", "Exception updating device record in the database: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            Finally
                If ConnOpened Then
                    If tSQLTrans IsNot Nothing Then tSQLTrans.Dispose()
                    SQLcommand.Dispose()
                    tSQLConn.Close()
                    tSQLConn.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Removes the device row with the given ref on a fresh connection, with no explicit
        ''' transaction. It returns True when the statement runs, even if no row matched, and False
        ''' when the connection cannot be opened or the delete throws.
        ''' </summary>
        Friend Function DeleteDevice(ByVal ref As Integer) As Boolean
            ' Debug output is written only when bit 256 is set in gDebug.
            If (gDebug And 256) = 256 Then WriteDebugLog("DeleteDevice(Ref=" & ref.ToString & ")", 256, False, False, False, False, False)
            Dim tSQLConn As SQLiteConnection = Nothing 'When nothing, will open a new connection, otherwise it will use the passed object.
            Dim SQLcommand As SQLiteCommand = Nothing
            tSQLConn = GetConnectionADODB(DBOpenMode.ReadWrite, "")
            If tSQLConn Is Nothing Then Return False

            Try
                SQLcommand = tSQLConn.CreateCommand
                SQLcommand.CommandText = "DELETE from Devices where ref = " & ref.ToString(P)
                SQLcommand.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                WriteMon("Error", "Delete (DeviceA) Error: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            Finally
                SQLcommand.Dispose()
                tSQLConn.Close()
                tSQLConn.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Loads every device row into a new list. It returns Nothing when the connection cannot be
        ''' opened or an exception occurs, and in the exception case the message goes into emessage.
        ''' A table with no rows gives an empty list. Rows that fail to parse are logged and
        ''' skipped, so the list can be shorter than the table.
        ''' </summary>
        Private Function GetDevices(ByRef emessage As String) As List(Of Classes.DeviceClass)
            If (gDebug And 256) = 256 Then WriteDebugLog("GetDevices", 256, False, False, False, False, False)
            Dim ThisDev As Classes.DeviceClass = Nothing
            Dim colDevices As New List(Of Classes.DeviceClass)

            Dim tSQLConn As SQLiteConnection = Nothing 'When nothing, will open a new connection, otherwise it will use the passed object.
            Dim SQLcommand As SQLiteCommand = Nothing
            Dim SQLreader As SQLiteDataReader = Nothing

            ' The connection is opened in read mode because this path only selects.
            tSQLConn = GetConnectionADODB(DBOpenMode.Read, "")
            If tSQLConn Is Nothing Then Return Nothing

            Try
                SQLcommand = tSQLConn.CreateCommand
                SQLcommand.CommandText = "select * from Devices"
                SQLreader = SQLcommand.ExecuteReader
                If SQLreader.HasRows Then
                    Do While SQLreader.Read()
                        ' ThisDev is passed ByRef and reassigned to a new instance on each call,
                        ' so every list entry is a separate object even though one variable is
                        ' reused.
                        If SQLReader_Device(ThisDev, SQLreader) Then
                            ' A row can report success without giving a device; such rows are
                            ' skipped rather than adding a null entry.
                            If ThisDev Is Nothing Then Continue Do
                            colDevices.Add(ThisDev)
                        Else
                            Try
                                fDEBUG_DATABASE("Error reading DEVICES row at depth " & SQLreader.Depth.ToString)
                            Catch ex As Exception
                            End Try
                        End If
                    Loop
                    SQLreader.Close()
                    Return colDevices
                End If
                SQLreader.Close()
                Return colDevices
            Catch ex As Exception
                fDEBUG_DATABASE("Exception in GetDevices: " & ex.Message)
                emessage = ex.Message
                Return Nothing
            Finally
                SQLcommand.Dispose()
                tSQLConn.Close()
                tSQLConn.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Builds one device from the current reader row in three passes over its columns, matching
        ''' names case-insensitively. The first pass reads ref, name and locations into a scratch
        ''' device used only for messages and BadDevices. The second reads object_version. The third
        ''' deserializes object_data by the route that version selects. It returns False with dvRet
        ''' set to Nothing on exceptions, on missing or empty data and when the derived-store
        ''' conversion returns Nothing. When a deserialization call itself fails, it returns False
        ''' without clearing dvRet.
        ''' </summary>
        Private Function SQLReader_Device(ByRef dvRet As Classes.DeviceClass, ByRef SQLreader As SQLiteDataReader) As Boolean
            Dim DevRef As Integer
            Dim ThisVer As Double
            Try
                If BadDevices Is Nothing Then BadDevices = New List(Of Integer)
                dvRet = New Classes.DeviceClass
                Dim DevStr As String = "(Unknown)"
                Dim objbyte() As Byte = Nothing
                Dim ThisDev As New Classes.DeviceClass
                ' Columns are found by name rather than position, so the column order of select *
                ' does not matter.
                For ordinal As Integer = 0 To SQLreader.FieldCount - 1
                    Select Case SQLreader.GetName(ordinal).ToLower
                        Case "ref"
                            ReadDB(ThisDev.HSRef, SQLreader, ordinal)
                            DevRef = ThisDev.HSRef
                        Case "name"
                            ReadDB(ThisDev.HSName, SQLreader, ordinal)
                        Case "location"
                            ReadDB(ThisDev.HSLocation, SQLreader, ordinal)
                        Case "location2"
                            ReadDB(ThisDev.HSLocation2, SQLreader, ordinal)
                        Case Else
                    End Select
                Next
                ' Set when the stored version is above 99, meaning the blob holds a store object
                ' rather than a directly serialized device.
                Dim _oldStyleVersion As Boolean = False
                For ordinal As Integer = 0 To SQLreader.FieldCount - 1
                    Select Case SQLreader.GetName(ordinal).ToLower
                        Case "object_version"
                            ReadDB(ThisVer, SQLreader, ordinal)
                            If ThisVer > 99 Then
                                _oldStyleVersion = True
                            Else
                                ' For versions of 99 or below, the stored value is compared with
                                ' the version of a freshly created device. A mismatch only logs
                                ' warnings; loading still goes ahead.
                                If ThisVer <> ThisDev.Version Then
                                    Try
                                        DevStr = "Ref=" & ThisDev.HSRef.ToString & ", Name=" & ThisDev.HSName & ", Location/2=" & ThisDev.HSLocation & "/" & ThisDev.HSLocation2
                                    Catch ex As Exception
                                        DevStr = "(Unknown)"
                                    End Try
                                    fDEBUG_DATABASE("There is a device with an unsupported version in the database - it MAY NOT be loaded! Device: " & DevStr)
                                    WriteMon("Warning", "There is a device with an unexpected version in the database - if you are updating, it should load ok, if you are downgrading it may not be loaded: " & DevStr, "#FF0000", 0, "SQLReader_Device", 0, True)
                                End If
                            End If
                            ' ObjectVer is kept outside this function, and the third pass reads it
                            ' to choose between clsDBStoreV2 and clsDBStore. If a row has no
                            ' object_version column, ThisVer stays 0, ObjectVer is not updated and
                            ' the direct route is taken.
                            ObjectVer = ThisVer
                            Exit For
                        Case Else
                    End Select
                Next
                ' The device is reset before the data pass, so a row without an object_data column
                ' returns True with a blank device.
                dvRet = New Classes.DeviceClass
                For ordinal As Integer = 0 To SQLreader.FieldCount - 1
                    Select Case SQLreader.GetName(ordinal).ToLower
                        Case "object_data"
                            'This should always be first? It's now out of order if you add something
                            'and access a previously read variable..
                            ReadDB(objbyte, SQLreader, ordinal)
                            If objbyte Is Nothing Then
                                dvRet = Nothing
                                Return False
                            End If
                            If objbyte.Length < 1 Then
                                dvRet = Nothing
                                Return False
                            End If
                            Try
                                ' Worked cases: version 101 goes to clsDBStoreV2 and
                                ' DBStoreToDeviceV2; version 100 goes to clsDBStore and
                                ' DBStoreToDevice; version 99 or lower, including a missing
                                ' version that leaves 0, is deserialized straight into dvRet.
                                If _oldStyleVersion Then
                                    If ObjectVer > 100 Then
                                        Dim dbs As clsDBStoreV2 = Nothing
                                        dbs = New clsDBStoreV2
                                        If Not DeSerializeObject(objbyte, dbs) Then
                                            WriteMon("Warning", "Unable to load device-1 " & ThisDev.HSName, "", 0, "HomeSeer", 0, True)
                                            ' Only positive refs are recorded, so a row whose ref
                                            ' was missing or zero fails without a BadDevices
                                            ' entry.
                                            If DevRef > 0 Then
                                                Try
                                                    BadDevices.Add(DevRef)
                                                Catch
                                                End Try
                                            End If
                                            Return False
                                        End If
                                        dvRet = DBStoreToDeviceV2(dbs)
                                    Else
                                        Dim dbs As clsDBStore = Nothing
                                        dbs = New clsDBStore
                                        If Not DeSerializeObject(objbyte, dbs) Then
                                            WriteMon("Warning", "Unable to load device-2 " & ThisDev.HSName, "", 0, "HomeSeer", 0, True)
                                            If DevRef > 0 Then
                                                Try
                                                    BadDevices.Add(DevRef)
                                                Catch
                                                End Try
                                            End If
                                            Return False
                                        End If
                                        dvRet = DBStoreToDevice(dbs)
                                    End If
                                    If dvRet Is Nothing Then Return False
                                    ' Exit For stops the column scan once the device is built, so
                                    ' any later columns are ignored.
                                    Exit For
                                Else
                                    If Not DeSerializeObject(objbyte, dvRet) Then
                                        WriteMon("Warning", "Unable to load device-3 " & ThisDev.HSName, "", 0, "HomeSeer", 0, True)
                                        If DevRef > 0 Then
                                            Try
                                                BadDevices.Add(DevRef)
                                            Catch
                                            End Try
                                        End If
                                        Return False
                                    End If
                                    Exit For
                                End If
                            Catch ex As Exception
                                ' DevStr still holds "(Unknown)" here unless the version-mismatch
                                ' warning filled it in earlier, so these logs often identify the
                                ' device only by its ref.
                                If _oldStyleVersion Then
                                    fDEBUG_DATABASE("Exception deserializing a device from DBStore object - it will NOT be loaded! Device: " & DevStr & ", Ex=" & ex.Message)
                                    WriteMon("Error", "Exception deserializing a device from DBStore object - it will NOT be loaded! Device: " & DevStr & " Ref:" & DevRef.ToString, "#FF0000", 0, "SQLReader_Device", 0, True)
                                Else
                                    fDEBUG_DATABASE("Exception deserializing a device - it will NOT be loaded! Device: " & DevStr & ", Ex=" & ex.Message)
                                    WriteMon("Error", "Exception deserializing a device from the database - it will NOT be loaded! Device: " & DevStr & " Ref:" & DevRef.ToString, "#FF0000", 0, "SQLReader_Device", 0, True)
                                End If
                                dvRet = Nothing
                                If DevRef > 0 Then
                                    Try
                                        BadDevices.Add(DevRef)
                                    Catch
                                    End Try
                                End If
                                Return False
                            End Try
                        Case Else
                    End Select
                Next
                ' A device whose in-memory version differs from the stored one is queued for
                ' re-saving only when the stored version is below 101. Example: a version 100 row
                ' loaded through clsDBStore is queued, while a 101 row never is.
                If ThisVer <> dvRet.Version Then
                    If ThisVer < 101 Then
                        'We need to save this device
                        If colDeviceReSave Is Nothing Then colDeviceReSave = New List(Of Classes.DeviceClass)
                        colDeviceReSave.Add(dvRet)
                    End If
                End If
                Return True
            Catch ex As Exception
                fDEBUG_DATABASE("Exception in SQLReader for Device Record: " & ex.Message)
                dvRet = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Checks for a row with the given ref and separates three outcomes: Yes, No and
        ''' Error_Occurred. The error case covers both a failed connection and a failed query, so
        ''' callers can avoid treating a failure as absence.
        ''' </summary>
        Friend Function DeviceExistsInDB(ByVal ref As Integer) As enumExistsDB
            If (gDebug And 256) = 256 Then WriteDebugLog("DeviceExistsInDB(Ref=" & ref.ToString & ")", 256, False, False, False, False, False)
            Dim tSQLConn As SQLiteConnection = Nothing 'When nothing, will open a new connection, otherwise it will use the passed object.
            Dim SQLcommand As SQLiteCommand = Nothing
            Dim SQLreader As SQLiteDataReader = Nothing
            tSQLConn = GetConnectionADODB(DBOpenMode.Read, "")
            If tSQLConn Is Nothing Then Return enumExistsDB.Error_Occurred

            Try
                SQLcommand = tSQLConn.CreateCommand
                ' LIMIT 1 stops the query at the first match; only the presence of a row is used.
                SQLcommand.CommandText = "SELECT * from Devices WHERE ref = " & ref.ToString(P) & " LIMIT 1"
                SQLreader = SQLcommand.ExecuteReader
                If SQLreader.HasRows Then
                    SQLreader.Close()
                    Return enumExistsDB.Yes
                End If
                SQLreader.Close()
                Return enumExistsDB.No
            Catch ex As Exception
                fDEBUG_DATABASE("Exception in DeviceExistsInDB (Ref=" & ref.ToString & "): " & ex.Message)
                Return enumExistsDB.Error_Occurred
            Finally
                SQLcommand.Dispose()
                tSQLConn.Close()
                tSQLConn.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Returns the refs of all device rows, keeping only positive values. It returns Nothing
        ''' when the connection cannot be opened or an exception occurs.
        ''' </summary>
        Friend Function DeviceRefsInDB() As List(Of Integer)
            If (gDebug And 256) = 256 Then WriteDebugLog("DeviceRefsInDB", 256, False, False, False, False, False)
            Dim tSQLConn As SQLiteConnection = Nothing 'When nothing, will open a new connection, otherwise it will use the passed object.
            Dim SQLcommand As SQLiteCommand = Nothing
            Dim SQLreader As SQLiteDataReader = Nothing
            tSQLConn = GetConnectionADODB(DBOpenMode.Read, "")
            If tSQLConn Is Nothing Then Return Nothing

            Dim lr As New List(Of Integer)
            Dim cnt As Long
            Try
                SQLcommand = tSQLConn.CreateCommand
                SQLcommand.CommandText = "SELECT COUNT(*) from Devices"
                ' ExecuteScalar returns the row count. On an empty table cnt stays 0 and an
                ' empty list is returned without a second query.
                Dim ov As Object = SQLcommand.ExecuteScalar
                ' The count command is disposed here and the variable is reused for the second
                ' query. Finally then disposes whichever command it holds last.
                SQLcommand.Dispose()

                If ov IsNot Nothing AndAlso Not IsDBNull(ov) Then cnt = Convert.ToInt64(ov)
                If cnt > 0 Then
                    SQLcommand = tSQLConn.CreateCommand
                    SQLcommand.CommandText = "SELECT ref from Devices"
                    SQLreader = SQLcommand.ExecuteReader
                    If SQLreader.HasRows Then
                        Do While SQLreader.Read()
                            Dim strowRef As Integer
                            ' The ref is read by position 0, which is safe because the query
                            ' selects only that column.
                            strowRef = CType(SQLreader.GetInt32(0), Integer)
                            If strowRef > 0 Then lr.Add(strowRef)
                        Loop
                    End If
                End If
                ' The reader exists only when the count was above zero, hence the null check.
                If SQLreader IsNot Nothing Then SQLreader.Close()
                Return lr
            Catch ex As Exception
                fDEBUG_DATABASE("Exception in DeviceRefsInDB: " & ex.Message)
                Return Nothing
            Finally
                SQLcommand.Dispose()
                tSQLConn.Close()
                tSQLConn.Dispose()
            End Try
        End Function

#End Region

#Region "Database Event Functions"
        ''' <summary>
        ''' Saves each event through EventAddUpdate and carries on past failures. It returns False
        ''' if any event failed or an exception stopped the loop. A null list returns False, an
        ''' empty list returns True, and null entries are skipped without affecting the result.
        ''' </summary>
        Private Function SaveEvents(ByRef colEvents As List(Of Classes.EventClass)) As Boolean
            If colEvents Is Nothing Then Return False
            If colEvents.Count < 1 Then Return True
            Dim bRet As Boolean = True
            Try
                For Each ev As Classes.EventClass In colEvents
                    If ev Is Nothing Then Continue For
                    If Not EventAddUpdate(ev) Then
                        bRet = False
                        fDEBUG_DATABASE("Updating event " & ev.Name & " in the database FAILED.")
                        WriteMon("Database", "ERROR, event " & ev.Name & " failed to be updated or added to the database.", "", 0, "HomeSeer", 0, True)
                    End If
                Next
                Return bRet
            Catch ex As Exception
                fDEBUG_DATABASE("Exception in SaveEvents: " & ex.Message)
                WriteMon("Database", "ERROR, Exception in SaveEvents: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Decides between insert and update for one event by first checking whether its ref
        ''' exists.
        ''' </summary>
        Private Function EventAddUpdate(ByRef ev As Classes.EventClass) As Boolean
            If ev Is Nothing Then Return False
            fDEBUG_DATABASE("EventAddUpdate(evRef=" & ev.evRef.ToString & ")")
            ' While the system is paused, the event is not written, but True is returned, so
            ' SaveEvents counts it as saved.
            If gPauseSystem Then Return True

            Dim Exists As enumExistsDB
            Try
                ' Any exception from the existence check is treated like Error_Occurred.
                Exists = EventExistsInDB(ev.evRef)
            Catch
                Exists = enumExistsDB.Error_Occurred
            End Try
            Select Case Exists
                Case enumExistsDB.No
                    fDEBUG_DATABASE("EventAddUpdate(evRef=" & ev.evRef.ToString & ") CALLING ADD")
                    Return EventAdd(ev) 'Add the event
                Case enumExistsDB.Yes
                    fDEBUG_DATABASE("EventAddUpdate(evRef=" & ev.evRef.ToString & ") CALLING UPDATE")
                    Return EventUpdate(ev) 'Update the event
                ' When existence cannot be decided, nothing is written and False is returned, so
                ' an insert never happens on an unknown state.
                Case Else
                    fDEBUG_DATABASE("EventAddUpdate(evRef=" & ev.evRef.ToString & ") ERROR GETTING EVENT IN THE DATABASE")
                    Return False
            End Select
        End Function
#End Region

    End Class
End Namespace
