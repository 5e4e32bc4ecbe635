Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Scheduler.Classes

Namespace AlvoTra

    ''' <summary>
    ''' The configuration store as the rest of the program calls it: start and stop its save thread,
    ''' load the configuration at start-up, queue a save or delete of an item, save everything now,
    ''' and the small SQL helpers that the SQLite databases (energy, log, the .hsd import) share.
    ''' The live store is Global_Vars2.HSDB, a JsonDatabase (devices.json, events.json,
    ''' eventgroups.json, counters.json and timers.json in a folder under Data); an old .hsd file
    ''' named as the configuration is imported into it.
    ''' </summary>
    Friend Module Database_Utils

        ''' <summary>
        ''' The culture numbers and dates are written to SQL text with.
        ''' </summary>
        Friend ReadOnly P As CultureInfo = CultureInfo.InvariantCulture

        ''' <summary>
        ''' The store's save thread (JsonDatabase.SaveItemThreadProc).
        ''' </summary>
        Private SaveThread As Thread
        Private ReadOnly StoreLock As New Object

        ''' <summary>
        ''' The live store, made on first use.
        ''' </summary>
        Private Function Store() As JsonDatabase
            SyncLock StoreLock
                If HSDB Is Nothing Then HSDB = New JsonDatabase
                Return HSDB
            End SyncLock
        End Function

        ''' <summary>
        ''' Starts the save thread of the store (again, when it has died).
        ''' </summary>
        Friend Sub SaveItemThreadInit()
            Dim db As JsonDatabase = Store()
            SyncLock StoreLock
                db.SaveItemThreadInit(SaveThread)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Lets the save thread write what is queued and waits for it to end (at shut-down, once
        ''' gInShutDown is set).
        ''' </summary>
        Friend Sub StopSaveItemThread()
            If HSDB Is Nothing Then Exit Sub
            HSDB.StopSaveItemThread(SaveThread)
        End Sub

        ''' <summary>
        ''' Loads the configuration named ConfigFile (a store folder, or an .hsd file to import) into
        ''' the device list and EventManager, replacing what they hold.
        ''' </summary>
        Friend Function LoadConfig(ByVal ConfigFile As String) As Boolean
            If StringIsNullOrEmpty(ConfigFile) Then ConfigFile = gConfigFilename
            Try
                Return Store().LoadConfig(ConfigFile, True)
            Catch ex As Exception
                WriteMon("Error", "Loading the configuration " & ConfigFile & ": " & ex.Message, "", 0, "BravoBex", 0, True)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Queues the store work for an item: a device (Item the DeviceClass, or Nothing for the
        ''' whole device file), events and groups, counters, timers, Z-Wave scenes, or everything. The
        ''' save thread writes the files. Categories and Vacuum need nothing in the JSON store. False
        ''' when the request could not be queued.
        ''' </summary>
        Friend Function DoDBConfigItem(ByVal DoWhat As DBDoWhat, ByVal Item As Object, Optional ByVal Ref As Integer = 0) As Boolean
            Dim db As JsonDatabase = Store()
            Try
                Select Case DoWhat
                    Case DBDoWhat.SaveDevice, DBDoWhat.SaveDeviceStates, DBDoWhat.DeleteDevice
                        Dim dv As DeviceClass = TryCast(Item, DeviceClass)
                        If dv IsNot Nothing Then
                            db.QueueDeviceSave(DoWhat, dv)
                        Else
                            db.QueueTask(DoWhat)
                        End If
                    Case DBDoWhat.SaveEvents, DBDoWhat.DeleteEvent, DBDoWhat.SaveEventGroup, DBDoWhat.SaveEventGroups, DBDoWhat.DeleteEventGroup, DBDoWhat.SaveEventTypes
                        db.QueueEventSave(DoWhat)
                    Case DBDoWhat.SaveCounter, DBDoWhat.DeleteCounter
                        db.QueueCounterSave(DoWhat)
                    Case DBDoWhat.SaveTimer, DBDoWhat.DeleteTimer
                        db.QueueTimerSave(DoWhat)
                    Case DBDoWhat.SaveEverything, DBDoWhat.SaveZWScenes
                        db.QueueTask(DoWhat)
                    Case DBDoWhat.SaveCategories, DBDoWhat.Vacuum
                    Case Else
                        Return False
                End Select
                Return True
            Catch ex As Exception
                WriteMon("Error", "Queueing database work (" & DoWhat.ToString & "): " & ex.Message, "", 0, "BravoBex", 0, True)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes the whole configuration now, without the save thread (at shut-down, and for
        ''' "save as"). FileName names the store: a name other than the current one that ends in
        ''' .json becomes the store folder under Data; any other name saves the current store.
        ''' SaveWhat (DBSaveWhat or DBDoWhat, 0 = everything) is taken as everything.
        ''' </summary>
        Friend Function SaveConfigDBReal(ByVal FileName As String, ByVal ShowProgress As Boolean, ByVal SaveWhat As Integer) As Boolean
            Dim db As JsonDatabase = Store()
            Try
                If Not StringIsNullOrEmpty(FileName) AndAlso FileName.Trim.ToLower.EndsWith(".json") Then
                    Dim folder As String = Path.GetFileName(FileName.Trim.TrimEnd("\"c, "/"c))
                    Dim full As String = FixPath(gExePath & "\Data\" & folder)
                    If Not Directory.Exists(full) Then Directory.CreateDirectory(full)
                    db.UpdateFolderName(folder)
                End If
                If ShowProgress Then WriteMon("Database", "Saving the configuration...", "", 0, "BravoBex", 0, True)
                Dim ok As Boolean = db.SaveNow()
                If ok Then gLastSaveConfigTime = Now
                Return ok
            Catch ex As Exception
                WriteMon("Error", "Saving the configuration: " & ex.Message, "", 0, "BravoBex", 0, True)
                Return False
            End Try
        End Function

#Region "SQL helpers"

        ''' <summary>
        ''' Text as an SQL string literal ('' for a quote; Nothing gives '').
        ''' </summary>
        Friend Function DBTextQ(ByVal Text As String) As String
            If Text Is Nothing Then Text = ""
            Return "'" & Text.Replace("'", "''") & "'"
        End Function

        ''' <summary>
        ''' A date as an SQL string literal in the yyyy-MM-dd HH:mm:ss form the databases use.
        ''' </summary>
        Friend Function DBDateQ(ByVal d As Date) As String
            Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss", P) & "'"
        End Function

        ''' <summary>
        ''' Reads field Ordinal of the current row into Value, converted to Value's type (a byte
        ''' array as it is); a NULL field leaves Value as it is. False when the field cannot be read
        ''' or converted.
        ''' </summary>
        Friend Function ReadDB(Of T)(ByRef Value As T, ByVal Reader As IDataRecord, ByVal Ordinal As Integer) As Boolean
            Try
                If Reader Is Nothing OrElse Reader.IsDBNull(Ordinal) Then Return False
                Dim o As Object = Reader.GetValue(Ordinal)
                If o Is Nothing Then Return False
                Dim target As Type = GetType(T)
                ' A single-precision value is widened through its shortest text, so a stored 1.2
                ' reads as 1.2 and not 1.2000000476837158.
                If TypeOf o Is Single AndAlso Not target Is GetType(Single) Then o = Double.Parse(CSng(o).ToString("R", P), P)
                If target.IsAssignableFrom(o.GetType) Then
                    Value = DirectCast(o, T)
                    Return True
                End If
                Dim baseType As Type = If(Nullable.GetUnderlyingType(target), target)
                If baseType Is GetType(Date) AndAlso TypeOf o Is String Then
                    Dim d As Date
                    If Not Date.TryParse(CStr(o), P, DateTimeStyles.None, d) Then Return False
                    Value = DirectCast(CObj(d), T)
                    Return True
                End If
                If baseType.IsEnum Then
                    Value = DirectCast([Enum].ToObject(baseType, Convert.ToInt64(o, P)), T)
                    Return True
                End If
                If baseType Is GetType(Boolean) AndAlso Not TypeOf o Is Boolean Then
                    Value = DirectCast(CObj(Convert.ToInt64(o, P) <> 0), T)
                    Return True
                End If
                Value = DirectCast(Convert.ChangeType(o, baseType, P), T)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

#End Region

    End Module

End Namespace
