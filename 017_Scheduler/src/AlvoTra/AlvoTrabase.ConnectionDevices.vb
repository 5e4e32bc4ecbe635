' Opens SQLite connections to the device database and writes collections of device objects into
' it. The path comes from the argument or from mDBFileName as set through SetDB. A missing file
' and its folder are created, and failed opens are retried with pauses. SaveDevices checks which
' device references are already stored, then adds or updates each device inside one transaction on
' a read/write connection. DeviceToDBStore flattens a device into a named-value store and proves
' it with a serialize and deserialize round trip, returning Nothing when the store cannot be
' saved.
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.IO
Imports System.Threading
Imports HomeSeerAPI.PlugExtraData
Imports Scheduler.Classes
Namespace AlvoTra
    Partial Class AlvoTrabase
#Region "Private Variables"
        ''' <summary>
        ''' Returns a live connection object to the supplied database
        ''' </summary>
        ''' <returns>Connection object or NULL if failure</returns>
        ''' <remarks>Mode specifies the connection will be open for 'Read' or 'ReadWrite'</remarks>
        Private Function GetConnectionADODB(ByVal Mode As AlvoTrabaseOld.DBOpenMode, Optional ByVal sDBFilename As String = "") As SQLiteConnection
            ' Despite its name, connStr holds the fixed-up database file path; the real connection
            ' string is built later by GetConnectString.
            Dim connStr As String = "" 'connection string
            Dim fiDBFile As FileInfo
            Dim ts As TimeSpan
            ts = New TimeSpan()
            Dim bReadOnly As Boolean
            ' Only the Read mode gives a read-only connection; every other mode value opens
            ' read/write.
            If Mode = DBOpenMode.Read Then
                bReadOnly = True
            Else
                bReadOnly = False
            End If
            'These lines are put into place to handle the scenario where the database is already opened. This could be due to a number
            'of reasons, including that the web server (Usually apache or mongoose) is taking a long time to respond to a CGI request
            'that needs this database, and HS is trying to open the database again because it received a second CGI request and has limited
            'web threads available.  In such a scenario, the way to resolve this issue is to enable the Multiple Open option of the
            'SQLite dll. See in Class_SQLite.vb where this sQLite.OtherFlags is set.
            'The caution in enabling Multi-Transactions is that each individual transaction is more prone to failure if another transaction
            'is started while it is running. This produces a condition where two different DB tasks may succeed when run alone but will
            'both fail if attempted to run concurrently. The default SQLite setting is to act in a serialized fashion that prevents
            'concurrent DB access. We feel that the Multiple Open option is safer at this point in time if that situation occurs.
            Dim iRetries As Integer, iRetryMax As Integer = 4
            ' Set once the single extra attempt after the retries has been used, so that attempt
            ' happens at most once.
            Dim bTriedJournalDelete As Boolean
            Dim rtn As SQLiteConnection = Nothing
            ' An empty argument means the database last set through SetDB; a non-empty one
            ' overrides it for this call only and does not change mDBFileName.
            If sDBFilename <> "" Then
                connStr = FixPath(sDBFilename)
            Else
                connStr = FixPath(mDBFileName)
            End If
            ' Logged only when the 256 bit of gDebug is set; for example gDebug = 257 logs, while
            ' gDebug = 1 does not.
            If (Global_Vars.gDebug And 256) = 256 Then WriteDebugLog("GetADOConnection: " & connStr, 256, False, False, False, False, False)
            ' Each pass builds a new connection object and tries again, and the loop ends only
            ' through a Return. For a file that never opens, attempts 1 to 5 each fail and raise
            ' iRetries from 0 to 4 after a 5 second pause. Attempt 6 follows one more pause, and
            ' its failure returns Nothing, after about 25 seconds of waiting in all.
            Do
                Try
                    rtn = New SQLiteConnection
                    If FileExists(connStr) = True Then 'the DB file exists
                        ' The open is announced on the monitor the first time, and again whenever
                        ' gDBFileNamePrev is non-empty and differs from mDBFileName; the
                        ' comparison uses mDBFileName, not the path actually being opened.
                        If (bWroteDBName = False) Or (gDBFileNamePrev <> mDBFileName And gDBFileNamePrev <> "") Then
                            WriteMon("Database", "Opening (Mode=" & CStr(IIf(bReadOnly, "Read Only", "Read/Write")) & ") up HomeSeer database " & connStr, "", 0, "", 0)
                            bWroteDBName = True
                        End If
                        Try
                            ' The connection opens in the mode chosen by bReadOnly; an exception
                            ' from either line goes to the retry handling below.
                            rtn.ConnectionString = Me.GetConnectString(connStr, bReadOnly)
                            rtn.Open()
                        Catch ex As Exception
                            ' While retries remain, wait 5 seconds and jump back to the top of the
                            ' loop, where rtn is replaced by a fresh connection object.
                            If iRetries < iRetryMax Then
                                WriteMon("Warning", "Database failed to open, waiting then retrying..." & ex.Message, "", 0, "", 0)
                                Thread.Sleep(5000)
                                iRetries = iRetries + 1
                                Continue Do
                            End If
                            ' Only reached once the retries are used up. The "-journal" file
                            ' beside the database is SQLite's rollback journal. It is left in place
                            ' so SQLite can roll back an interrupted transaction. After one more
                            ' pause the open is tried again, and bTriedJournalDelete is set so this
                            ' happens only once.
                            If Not bTriedJournalDelete Then
                                Try
                                    Thread.Sleep(5000)
                                Catch exi As Exception
                                End Try
                                bTriedJournalDelete = True
                                Continue Do
                            End If
                            ' Reached only when the extra attempt has also failed; callers get
                            ' Nothing and must check for it.
                            WriteMon("Error", "Database failed to open.  File: " & mDBFileName & ", Exception=" & ex.Message, "", 0, "", 0)
                            Return Nothing
                        End Try
                        ' On success the caller owns the open connection and must close and
                        ' dispose it, as SaveDevices does in its Finally block.
                        Return rtn
                    Else 'the DB file does NOT exist
                        ' A missing file is created rather than reported as an error.
                        Try
                            ' Always read/write here, whatever Mode asked for, because the new
                            ' file has to be created and written.
                            rtn.ConnectionString = Me.GetConnectString(connStr, False)
                            Dim sDirectory As String
                            ' The folder part of the path is created first so that CreateFile has
                            ' a directory to write into.
                            sDirectory = System.IO.Path.GetDirectoryName(connStr)
                            If Not Directory.Exists(sDirectory) Then
                                Directory.CreateDirectory(sDirectory)
                            End If
                            ' CreateFile makes an empty database file; no tables are created in
                            ' this method.
                            SQLiteConnection.CreateFile(connStr)
                            rtn.Open()
                            Return rtn
                        Catch ex As Exception
                            ' Creation is not retried: any failure in this branch logs and returns
                            ' Nothing at once.
                            WriteMon("Error", "Database failed to be created or opened. File: " & mDBFileName & ", Exception=" & ex.Message, "", 0, "", 0)
                            Return Nothing
                        End Try
                    End If
                Catch ex As Exception
                    ' Errors outside the open attempts, such as from FileExists or the monitor
                    ' write, end the call with Nothing instead of going through the retries.
                    WriteMon("Error", "GetConnection error " & ex.Message, "", 0, "", 0)
                    Return Nothing
                End Try
            Loop
        End Function
        ''' <summary>
        ''' Provides a valid connection string based on a filename and state
        ''' </summary>
        ''' <param name="DBFile">The fully qualified path to the file to connect to</param>
        ''' <param name="bReadOnly">True for read only connection.  False allows writes</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetConnectString(ByVal DBFile As String, ByVal bReadOnly As Boolean) As String
            ' A null or empty path is logged and falls through to return an empty string, so
            ' callers get "" rather than an exception.
            If String.IsNullOrEmpty(DBFile) Then
                WriteMon("Error", "DB Connection string cannot be generated with a null file name.", "", 0, "", 0)
                fDEBUG_DATABASE("DB Connection string was called with a null database file name.")
            Else
                ' Both strings differ only in the read only flag; each stores text as UTF-16 and
                ' sets synchronous=Full so SQLite syncs to disk on commit.
                If bReadOnly Then
                    Return "data source=" & DBFile & ";useutf16encoding=True;synchronous=Full;read only=True"
                Else
                    Return "data source=" & DBFile & ";useutf16encoding=True;synchronous=Full;read only=False"
                End If
            End If
            Return ""
        End Function
        ''' <summary>
        ''' Returns the path as normalized by FixPath in SetDB, not the raw string that was passed
        ''' in.
        ''' </summary>
        Public Function GetDB() As String
            Return mDBFileName
        End Function
        Public Sub SetDB(ByVal sDatapath As String)
            If (Global_Vars.gDebug And 256) = 256 Then WriteDebugLog("SetDB(" & sDatapath & ")", 256, False, False, False, False, False)
            ' Stored after FixPath so later opens and existence checks all use the normalized
            ' path.
            mDBFileName = FixPath(sDatapath)
        End Sub
        Private Function FileExists(ByVal fpath As String) As Boolean
            ' The path goes through FixPath here too, so raw and already fixed paths get the same
            ' normalization before the check.
            If File.Exists(FixPath(fpath)) Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Writes every non-null device in colDevices to the database in one transaction and
        ''' returns True only if each one was added or updated without a reported failure.
        ''' </summary>
        Private Function SaveDevices(ByRef colDevices As List(Of DeviceClass)) As Boolean
            ' Nothing counts as an error and returns False, while an empty list is a success that
            ' never touches the database.
            If colDevices Is Nothing Then
                Return False
            Else
                If colDevices.Count < 1 Then
                    Return True
                End If
            End If
            Dim failed As Boolean = False
            Dim trans As SQLiteTransaction = Nothing
            Dim db As SQLiteConnection = Nothing
            Dim cmd As SQLiteCommand = Nothing
            Dim existingDeviceRefs As List(Of Integer)
            ' Existing references are read before this method opens its own connection. If the
            ' read throws or yields Nothing, an empty list is used, so every device is then
            ' treated as new and sent to DeviceAdd.
            Try
                existingDeviceRefs = DeviceRefsInDB()
            Catch
                existingDeviceRefs = Nothing
            End Try
            If existingDeviceRefs Is Nothing Then
                existingDeviceRefs = New List(Of Integer)
            End If
            Try
                ' If the open fails this returns Nothing, and the next line then throws; the Catch
                ' below turns that into a False result.
                db = GetConnectionADODB(DBOpenMode.ReadWrite, "")
                cmd = db.CreateCommand()
                ' All adds and updates share this one transaction and command object, so the whole
                ' batch is committed together.
                trans = db.BeginTransaction()
                For Each tempDevice As DeviceClass In colDevices
                    ' Null entries are skipped and do not count as failures.
                    If tempDevice Is Nothing Then
                        Continue For
                    End If
                    Dim bAddDevice As Boolean = False
                    Dim bUpdateDevice As Boolean = False
                    ' Example: with refs 10 and 11 already stored, a device with HSRef 12 goes to
                    ' DeviceAdd and one with HSRef 11 goes to DeviceUpdate.
                    If Not existingDeviceRefs.Contains(tempDevice.HSRef) Then bAddDevice = True
                    If bAddDevice Then
                        bUpdateDevice = DeviceAdd(tempDevice, cmd)
                    Else
                        bUpdateDevice = DeviceUpdate(tempDevice, cmd)
                    End If
                    ' A single device failure is recorded and reported but does not stop the loop.
                    If Not bUpdateDevice Then
                        failed = True
                        fDEBUG_DATABASE("Updating device " & DeviceName(tempDevice) & " in the database FAILED.")
                        WriteMon("Database", "ERROR, device " & DeviceName(tempDevice) & " failed to be updated or added to the database.", "", 0, "", 0)
                    End If
                Next
                ' The commit happens even when some devices failed, so the ones that worked are
                ' kept; the False result tells the caller that at least one did not.
                trans.Commit()
                Return Not failed
            Catch ex As Exception
                fDEBUG_DATABASE("Exception in SaveDevices: " & ex.Message)
                WriteMon("Database", "ERROR, Exception in SaveDevices: " & ex.Message, "", 0, "", 0)
                Return False
            Finally
                ' Cleanup runs on every path; each object is checked because an early exception
                ' can leave any of them unset.
                If Not cmd Is Nothing Then cmd.Dispose()
                If Not db Is Nothing Then db.Close()
                If Not db Is Nothing Then db.Dispose()
                If Not trans Is Nothing Then trans.Dispose()
            End Try
        End Function
        ''' <summary>
        ''' Transforms the device's type for storage
        ''' </summary>
        ''' <param name="dv">Object to store</param>
        ''' <returns>Store object for storage, or Nothing if it fails the storage test</returns>
        ''' <remarks></remarks>
        Private Function DeviceToDBStore(ByRef dv As DeviceClass) As clsDBStore
            ' A null device yields an empty store, not Nothing, so callers cannot rely on Nothing
            ' alone to detect a missing device.
            Dim store As New clsDBStore
            If dv Is Nothing Then Return store 'send back the empty store
            Dim itemKey As String = ""
            ' These identifying fields are required: an exception on any of them abandons the
            ' device and returns Nothing. itemKey is set before each AddNamed so the message names
            ' the field that threw.
            Try
                itemKey = "HSRef"
                store.AddNamed(itemKey, dv.HSRef)
                itemKey = "HSName"
                store.AddNamed(itemKey, dv.HSName)
                ' The stored key is HSAddress although the value comes from HSmvarAddress; readers
                ' of the store must use the key name.
                itemKey = "HSAddress"
                store.AddNamed(itemKey, dv.HSmvarAddress)
                itemKey = "HSCode"
                store.AddNamed(itemKey, dv.HSCode)
                itemKey = "HSInterface"
                store.AddNamed(itemKey, dv.HSInterface)
                itemKey = "HSInterfaceInstance"
                store.AddNamed(itemKey, dv.HSInterfaceInstance)
                itemKey = "HSLocation"
                store.AddNamed(itemKey, dv.HSLocation)
                itemKey = "HSLocation2"
                store.AddNamed(itemKey, dv.HSLocation2)
                itemKey = "Misc"
                store.AddNamed(itemKey, dv.Misc)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting critical information (" & itemKey & ") into DBStore object: " & ex.Message)
                WriteMon("Error", "Exception putting critical information (" & itemKey & ") into DBStore object: " & ex.Message, "", 0, "", 0)
                Return Nothing
            End Try
            Try
                itemKey = "HSPlugExtraData"
                ' Plug-in extra data is serialized and then deserialized into a fresh
                ' clsPlugExtraData as a test. The original object is added only if that round trip
                ' works. A failed test only warns, and the device is still saved without this
                ' entry.
                Dim ped As Byte() = Nothing
                If SerializeObject(dv.HSPlugExtraData, ped) Then
                    Dim pedtest As New clsPlugExtraData
                    Try
                        If DeSerializeObject(ped, pedtest) Then
                            ' The live object is stored, not the ped bytes produced by the test.
                            store.AddNamed(itemKey, dv.HSPlugExtraData)
                        Else
                            WriteMon("Warning", "Could not save device PED for device " & dv.HSName & " Plugin: " & dv.HSInterface, "", 0, "", 0)
                        End If
                    Catch ex As Exception
                        fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & ")(Test Fail): " & ex.Message)
                        WriteMon("Warning", "Exception putting Plug-In Data into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & ") - Plug-In Data may be lost. Ex=" & ex.Message, "", 0, "", 0)
                    End Try
                End If
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
                WriteMon("Warning", "Exception putting Plug-In Data into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & ") - Plug-In Data may be lost. Ex=" & ex.Message, "", 0, "", 0)
            End Try
            ' From here on each optional field has its own Try. A failing value is only written to
            ' the debug log and left out, while the remaining fields are still added.
            Try
                itemKey = "HSAdditionalDisplayData"
                store.AddNamed(itemKey, dv.HSAdditionalDisplayData)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSAssociatedDevices"
                store.AddNamed(itemKey, dv.HSAssociatedDevices)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSAttention"
                store.AddNamed(itemKey, dv.HSAttention)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSButtons"
                store.AddNamed(itemKey, dv.HSButtons)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSCan_Dim"
                store.AddNamed(itemKey, dv.HSCan_Dim)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSDevice_Type_String"
                store.AddNamed(itemKey, dv.HSDevice_Type_String)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSDeviceType"
                store.AddNamed(itemKey, dv.HSDeviceType)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSdevString"
                store.AddNamed(itemKey, dv.HSdevString)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSdevValue"
                store.AddNamed(itemKey, dv.HSdevValue)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSImage"
                store.AddNamed(itemKey, dv.HSImage)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSImageLarge"
                store.AddNamed(itemKey, dv.HSImageLarge)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSLast_Change"
                store.AddNamed(itemKey, dv.HSLast_Change)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSRelationship"
                store.AddNamed(itemKey, dv.HSRelationship)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSScaleText"
                store.AddNamed(itemKey, dv.HSScaleText)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSScriptFunc"
                store.AddNamed(itemKey, dv.HSScriptFunc)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSScriptName"
                store.AddNamed(itemKey, dv.HSScriptName)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSStatus_Support"
                store.AddNamed(itemKey, dv.HSStatus_Support)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSStringSelected"
                store.AddNamed(itemKey, dv.HSStringSelected)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSUserNote"
                store.AddNamed(itemKey, dv.HSUserNote)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "HSUserAccess"
                store.AddNamed(itemKey, dv.HSUserAccess)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "ButtonScripts"
                store.AddNamed(itemKey, dv.ButtonScripts)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "InvalidValue"
                store.AddNamed(itemKey, dv.InvalidValue)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "NEW_InvalidValue"
                store.AddNamed(itemKey, dv.NEW_InvalidValue)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "NewDevString"
                store.AddNamed(itemKey, dv.NewDevString)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "NewDevValue"
                store.AddNamed(itemKey, dv.NewDevValue)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "SettingChanged_Time"
                store.AddNamed(itemKey, dv.SettingChanged_Time)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "VGPairs"
                store.AddNamed(itemKey, dv.VGPairs)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            Try
                itemKey = "VSPairs"
                store.AddNamed(itemKey, dv.VSPairs)
            Catch ex As Exception
                fDEBUG_DATABASE("Exception putting [" & itemKey & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv) & "): " & ex.Message)
            End Try
            ' The whole store must survive a serialize and deserialize round trip before it is
            ' returned. In the messages, [S] marks a serialization failure and [D] a
            ' deserialization failure. Either failure returns Nothing, so the device is not saved.
            Try
                'Serialize and test this store object.
                Dim StoreBytes() As Byte = Nothing
                If SerializeObject(store, StoreBytes) Then
                    Dim StoreTest As New clsDBStore
                    Try
                        If DeSerializeObject(StoreBytes, StoreTest) Then
                            'Store is ok.
                        Else
                            WriteMon("Error", "Data for " & DeviceName(dv) & " (" & dv.HSRef.ToString & ") failed a database storage test [D] and will NOT be saved.", "", 0, "", 0)
                            Return Nothing
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "Data for " & DeviceName(dv) & " (" & dv.HSRef.ToString & ") failed a database storage test [D] and will NOT be saved. Ex=" & ex.Message, "", 0, "", 0)
                        Return Nothing
                    End Try
                Else
                    WriteMon("Error", "Data for " & DeviceName(dv) & " (" & dv.HSRef.ToString & ") failed a database storage test [S] and will NOT be saved.", "", 0, "", 0)
                    Return Nothing
                End If
            Catch ex As Exception
                WriteMon("Error", "Data for " & DeviceName(dv) & " (" & dv.HSRef.ToString & ") failed a database storage test [S] and will NOT be saved. Ex=" & ex.Message, "", 0, "", 0)
                Return Nothing
            End Try
            ' The returned store holds every field that could be added, which may be fewer than
            ' all of them when optional fields or the plug-in data were skipped.
            Return store
        End Function
#End Region
    End Class
End Namespace
