Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.Threading
Imports Scheduler.Global_Vars2
Imports Scheduler.Classes
Imports Scheduler.Database_Utils
Imports Scheduler.Scheduler
Namespace AlvoTra

    Partial Friend Class AlvoTrabase


        ''' <summary>
        ''' Loops with no exit condition and leaves only when an exception reaches the outer Try;
        ''' exceptions other than thread aborts are reported as having stopped the save loop.
        ''' </summary>
        Private Sub SaveItemThreadProc()
            Dim sw As New Stopwatch
            Dim MyDevEnum As Classes.clsDeviceEnumeration = Nothing
            Dim d As Classes.DeviceClass = Nothing
            Dim ChangeValues As String = ""
            Dim dBool As Boolean = False
            Try

                While True
                    ' While paused, nothing is dequeued and no devices are scanned; the flag is
                    ' rechecked every five seconds.
                    If gPauseSystem = True Then
                        Thread.Sleep(5000)

                        Continue While
                    End If
                    If DataBaseQ.Count > 0 Then
                        Try
                            ' The head is only read here, not removed; it is removed after it has
                            ' been handled, even when handling throws.
                            Dim Theitem As SaveDBItem = DataBaseQ.Item(0)
                            ' A Nothing entry is dropped without any processing.
                            If (Theitem Is Nothing) Then
                                DataBaseQ.RemoveAt(0)
                                Continue While
                            End If

                            ' Items already flagged as duplicates of an earlier head are removed
                            ' here without being written.
                            If (Theitem.CancelIgnore) Then
                                DataBaseQ.RemoveAt(0)
                                Continue While
                            End If
                            ' Any later queued item that SaveDBItem.Equals treats as equal to the
                            ' head is flagged CancelIgnore, so three identical save requests cause
                            ' one write and the other two are discarded as they reach the head.
                            If DataBaseQ.Count > 1 Then
                                For i As Integer = 1 To (DataBaseQ.Count - 1)
                                    Dim QueuedItem As SaveDBItem = DataBaseQ.Item(i)
                                    If (Not QueuedItem Is Nothing) Then If Theitem.Equals(QueuedItem) Then QueuedItem.CancelIgnore = True
                                Next i
                            End If

                            ' Outside shutdown every item kind is dispatched; during shutdown only
                            ' SaveEverything runs and all other items are removed unprocessed.
                            If gInShutDown = False Then
                                ' Reset for each item; each case sets it from the success of its
                                ' own call, and it is used only for error logging.
                                dBool = False
                                Select Case Theitem.Do_What
                                    Case DBDoWhat.Vacuum
                                        dBool = HSDB.VacuumHomeSeerDB
                                        If (dBool = False) Then
                                            WriteMon("Error", "Database maintenance failed (Vacuum) - you may need to restart the program.")
                                        End If
                                    ' The configuration save kinds all go through
                                    ' DoDBConfigItemReal, with the item's With_This as the
                                    ' payload.
                                    Case DBDoWhat.SaveDevice, DBDoWhat.SaveDeviceStates, DBDoWhat.SaveEvents, DBDoWhat.SaveEventGroup, DBDoWhat.SaveEventGroups, DBDoWhat.SaveEventTypes, DBDoWhat.SaveCounter, DBDoWhat.SaveTimer
                                        dBool = DoDBConfigItemReal(Theitem.Do_What, Theitem.With_This)
                                    Case DBDoWhat.SaveCategories
                                        dBool = DoDBConfigItemReal(Theitem.Do_What, Theitem.With_This)
                                    Case DBDoWhat.SaveEverything
                                        dBool = SaveConfigDBReal(Theitem.DBName, False, DBDoWhat.SaveEverything)
                                    Case DBDoWhat.DeleteDevice
                                        dBool = HSDB.DeleteDevice(Theitem.ref)
                                        If (dBool = False) Then
                                            WriteMon("Error", "Deleting device with ref " & Theitem.ref.ToString)
                                        End If
                                    Case DBDoWhat.DeleteEvent
                                        dBool = HSDB.DeleteEvent(Theitem.ref)
                                        If (dBool = False) Then
                                            WriteMon("Error", "Deleting event with ref " & Theitem.ref.ToString)
                                        End If
                                    Case DBDoWhat.DeleteEventGroup
                                        Dim sTmp As String
                                        ' With_This carries the group name; if it is Nothing,
                                        ' ToString throws, the name becomes empty and the item is
                                        ' skipped.
                                        Try
                                            sTmp = Theitem.With_This.ToString.Trim
                                        Catch ex As Exception
                                            sTmp = ""
                                        End Try
                                        If Not StringIsNullOrEmpty(sTmp) Then
                                            ' Deletion is attempted only when the group is
                                            ' reported present, and a failure goes to the debug
                                            ' log rather than the monitor.
                                            If (HSDB.EventGroupExistsInDB(sTmp) = enumExistsDB.Yes) Then
                                                dBool = HSDB.DeleteEventGroup(sTmp)
                                                If (dBool = False) Then fDEBUG_DATABASE("Deleting event group " & sTmp & " failed.")
                                            End If
                                        End If
                                    Case DBDoWhat.DeleteCounter
                                        Dim sTmp As String
                                        Try
                                            sTmp = Theitem.With_This.ToString.Trim
                                        Catch ex As Exception
                                            sTmp = ""
                                        End Try
                                        If Not StringIsNullOrEmpty(sTmp) Then
                                            ' Unlike event groups, counters and timers are deleted
                                            ' without checking first that they exist.
                                            dBool = HSDB.DeleteCounter(sTmp)
                                            If (dBool = False) Then
                                                WriteMon("Error", "Deleting Counter Trigger named " & sTmp & " failed.")
                                            End If
                                        End If
                                    Case DBDoWhat.DeleteTimer
                                        Dim sTmp As String
                                        Try
                                            sTmp = Theitem.With_This.ToString.Trim
                                        Catch ex As Exception
                                            sTmp = ""
                                        End Try
                                        If Not StringIsNullOrEmpty(sTmp) Then
                                            dBool = HSDB.DeleteTimer(sTmp)
                                            If (dBool = False) Then
                                                WriteMon("Error", "Deleting Timer Trigger named " & sTmp & " failed.")
                                            End If
                                        End If
                                End Select
                            Else
                                ' During shutdown a full save still runs, so queued configuration
                                ' is written before exit.
                                If Theitem.Do_What = DBDoWhat.SaveEverything Then
                                    dBool = SaveConfigDBReal(Theitem.DBName, False, DBDoWhat.SaveEverything)
                                End If
                            End If
                        Catch ex As Exception
                            ' A failure in any handler is logged and the loop carries on; the item
                            ' is still removed below.
                            WriteMon("Error", "Saving database item: " & ex.Message)
                        End Try
                        DataBaseQ.RemoveAt(0)
                    End If
                    'process 1 item and then check for other stuff
                    If DataBaseQ.Count > 0 Then
                        Continue While
                    End If
                    'check for device settingchange
                    Try
                        ' Takes an enumerator over the device list and walks every device in it.
                        MyDevEnum = Global_Utils.DV_Request(DeviceList_Request.Get_Enumerator)
                        If MyDevEnum IsNot Nothing Then

                            Do While Not MyDevEnum.Finished
                                Try
                                    d = MyDevEnum.GetNext
                                    ' Nothing entries are skipped, and the loop keeps going until
                                    ' the enumerator reports Finished.
                                    If d Is Nothing Then Continue Do
                                    If d.ChangedSetting_Count > 0 Then
                                        ' Acts as a debounce. If the time in SettingChanged_Time
                                        ' is 10:00:00.500, a scan at 10:00:02.000 (1500 ms) waits,
                                        ' while one at 10:00:02.600 (2100 ms) processes the
                                        ' changes.
                                        If Now.Subtract(d.SettingChanged_Time).TotalMilliseconds > 1999 Then
                                            ' The string produced by ChangedSetting_Process is
                                            ' passed unchanged to DeviceSettingChanged.
                                            ChangeValues = d.ChangedSetting_Process
                                            DeviceSettingChanged(d, ChangeValues)
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' A failure on one device is logged and the enumeration moves
                                    ' on to the next.
                                    fDEBUG_DATABASE("Exception processing changed device settings in SaveItemThreadProc: " & ex.Message)
                                End Try
                            Loop
                        End If

                    Catch exn As System.Threading.ThreadAbortException
                    Catch exn As Exception
                        ' Any other failure in the scan is logged, and the loop continues with the
                        ' next pass.
                        fDEBUG_DATABASE("Exception in DeviceSettingChanged of SaveItemThreadProc: " & exn.Message)
                    End Try

                    'this is the end of the 1 item plus routine
                    If DataBaseQ.Count > 0 Then
                        Continue While
                    End If
                    ' Sleeps only when the queue is empty, so an item queued during the sleep can
                    ' wait up to 2.5 seconds.
                    Thread.Sleep(2500)
                End While
            Catch thex As Threading.ThreadAbortException
            Catch ex As Exception
                ' Reaching here ends the loop permanently, which is why the monitor message asks
                ' for a restart.
                fDEBUG_DATABASE("Exception in SaveItemThreadProc: " & ex.Message)
                WriteMon("Error", "The database save item thread has experienced an exception and is shut down - it may be necessary to restart the program: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Returns False when the check returns no rows, when any row mentions "missing from
        ''' index", or when the check throws; any other reported problem leaves the result True.
        ''' </summary>
        Friend Function Has_DB_Integrity(ByVal sFile As String) As Boolean
            Dim sReturn As String = ""
            Dim bReturn As Boolean = True
            Dim dbMain As SQLiteConnection = Nothing
            Dim sSQLc As SQLiteCommand = Nothing
            Dim dbRead As SQLiteDataReader = Nothing

            ' If no connection can be opened, no integrity problem is reported, so the caller
            ' keeps the file.
            dbMain = GetConnectionADODB(DBOpenMode.Read, sFile)
            If dbMain Is Nothing Then
                Return True
            End If

            Try
                sSQLc = dbMain.CreateCommand
                ' SQLite's integrity_check returns a single "ok" row for a sound file, or one text
                ' row for each problem found.
                sSQLc.CommandText = "PRAGMA integrity_check"

                dbRead = sSQLc.ExecuteReader

                If dbRead.HasRows Then
                    While dbRead.Read
                        ' Each row is read, but only an index-mismatch message turns the result to
                        ' False.
                        sReturn = dbRead.GetString(0)
                        If sReturn.Contains("missing from index") Then
                            bReturn = False
                        End If
                    End While
                    dbRead.Close()
                Else
                    bReturn = False
                End If
            Catch ex As Exception
                bReturn = False
            Finally
                sSQLc.Dispose()
                dbMain.Close()
                dbMain.Dispose()
            End Try
            Return bReturn
        End Function
        ''' <summary>
        ''' Returns False for a Nothing or blank path, a failed creation or any exception, and True
        ''' once a database file is found or created.
        ''' </summary>
        Friend Function Check_Create_DB(ByVal sFile As String, Optional ByVal Check_DB_Integrity As Boolean = False) As Boolean

            If sFile Is Nothing Then Return False
            If String.IsNullOrEmpty(sFile.Trim) Then Return False

            Dim sReturn As String = ""
            Dim reload As Boolean = False
            Try
                ' The path is normalised with FixPath and trimmed before the integrity check and
                ' the extension test use it.
                sFile = FixPath(sFile).Trim
                ' When requested, a file that fails the integrity check is deleted, so the code
                ' below creates a fresh database in its place.
                If Check_DB_Integrity Then
                    'if there is a db integrity problem, delete the database so that it will be recreated below
                    If Not Has_DB_Integrity(sFile) Then IO.File.Delete(sFile)
                End If


                ' The extension test upper-cases the path first, so "config.hsd" and "config.HSD"
                ' both take this branch.
                If Right(sFile.ToUpper, 4) = ".HSD" Then    'these two lines added to avoid .dbh loop for exe added 1/2/05
                    If Not IO.File.Exists(FixPath(sFile)) Then
                        sReturn = HSDB.CreateDB(sFile)
                        ' Success is recognised only by this exact message; any other text counts
                        ' as a failure and clears gInConfigSave before returning False.
                        If sReturn <> "Configuration Database Created." Then
                            WriteMon("Database", "Error(1): Creating new database, result is " & sReturn)
                            fDEBUG_DATABASE("SaveConfigDB-Failed DB Create")
                            gInConfigSave = False
                            Return False
                        End If
                        WriteMon("Database", "Creating new database, result is " & sReturn)
                        ' The newly created file is made the current database, just as an existing
                        ' file is in the Else branch.
                        HSDB.SetDB(sFile)
                        fDEBUG_DATABASE("SaveConfigDB-Created new DB")
                    Else
                        fDEBUG_DATABASE("SaveConfigDB-DBLoaded(1)=" & DBLoaded.ToString)
                        HSDB.SetDB(sFile)
                    End If
                Else
                    ' For other extensions, the last four characters are replaced with ".hsd", so
                    ' "home.dat" becomes "home.hsd". A name shorter than four characters makes
                    ' Left throw, which ends in the Catch and returns False.
                    WriteMon("Database", "Error: SaveConfig was passed a filename that does not appear to have an HSD extension: " & sFile)
                    If Not IO.File.Exists(FixPath(Left(sFile, Len(sFile) - 4) & ".hsd")) Then
                        sReturn = HSDB.CreateDB(Left(sFile, Len(sFile) - 4) & ".hsd")
                        If sReturn <> "Configuration Database Created." Then
                            WriteMon("Database", "Error(2): Creating new database, result is " & sReturn)
                            fDEBUG_DATABASE("SaveConfigDB-Failed DB Create")
                            gInConfigSave = False
                            Return False
                        End If
                        WriteMon("Database", "Creating new database, result is " & sReturn)
                        HSDB.SetDB(Left(sFile, Len(sFile) - 4) & ".hsd")
                        fDEBUG_DATABASE("SaveConfigDB-Created new DB")
                    Else
                        ' In this branch an existing .hsd file is only logged, and HSDB.SetDB is
                        ' not called for it.
                        fDEBUG_DATABASE("SaveConfigDB-DBLoaded(1)=" & DBLoaded.ToString)
                    End If
                End If
                Return True
            Catch ex As Exception
                fDEBUG_DATABASE("Exception in Check_Create_DB: " & ex.Message)
                Return False
            End Try


        End Function
    End Class
End Namespace
