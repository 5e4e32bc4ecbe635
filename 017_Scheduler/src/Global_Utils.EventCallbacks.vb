' Keeps the registry of event callbacks in the shared CBObjList and raises events to HomeSeer
' through hsiface, alongside helpers for audio paths, FTP, version strings and file locks.
' Registrations are stored under string keys built from plugin name, instance, event type and
' generic type, and the same key rules let the unregister and remove calls find them again. Access
' to the list goes through its SyncRoot lock. Raising an event builds an Object array whose
' element 0 is the event code as an Integer, followed by the payload, and hands it to
' hsiface.SendEventCallBack. Device changes are queued in whqueue and drained by one background
' thread that posts JSON to each webhook until gInShutDown is set.
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Text
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Logging
Imports Newtonsoft.Json
Imports Scheduler.Classes
Imports System.Data.SQLite
Imports System.Threading
Imports System.Collections.Concurrent

Partial Module Global_Utils

#Region "Callbacks"

  ''' <summary>
  ''' Drops every registration at once. On Error Resume Next lets it run to the end even if one step
  ''' throws, and the Nothing check covers a list that was never created.
  ''' </summary>
  Public Sub RemoveAllCallbacks()
    On Error Resume Next
    If CBObjList Is Nothing Then Exit Sub
    ' Locking SyncRoot keeps registration and raise calls on other threads from seeing the list
    ' half-cleared.
    SyncLock CBObjList.SyncRoot
    If CBObjList.Count > 0 Then
      Dim de As DictionaryEntry
      For Each de In CBObjList
        de.Value = Nothing
      Next
      CBObjList.Clear()
    End If
    End SyncLock
  End Sub

  ''' <summary>
  ''' Removes the callbacks.
  ''' </summary>
  ''' <param name="PIorScriptName"></param>
  ''' <param name="evType">The ev type.</param>
  ''' <remarks></remarks>
  Public Sub RemoveCallbacks(ByVal PIorScriptName As String, Optional ByVal evType As Integer = 0)
    Dim de As DictionaryEntry, RemList As New SortedList, pcb As objcb

    ' Colons are stripped from the name before comparing, so a name passed as "Plugin:" matches a
    ' stored PIName of "Plugin".
    PIorScriptName = PIorScriptName.Replace(":", "")
    Try
      SyncLock CBObjList.SyncRoot

      If CBObjList IsNot Nothing Then
        If CBObjList.Count > 0 Then
          ' An entry matches when its PIName equals the name exactly (case-sensitive), or else
          ' when its Script equals it ignoring case and surrounding spaces. An evType of 0 matches
          ' every event type; any other value limits removal to that type.
          For Each de In CBObjList
            pcb = CType(de.Value, objcb)
            If pcb.PIName = PIorScriptName Then
              If Not evType = 0 Then
                If pcb.evtype = evType Then
                  RemList.Add(de.Key, de.Value)
                End If
              Else
                RemList.Add(de.Key, de.Value)
              End If
            ElseIf pcb.Script.Trim.ToLower = PIorScriptName.Trim.ToLower Then
              If Not evType = 0 Then
                If pcb.evtype = evType Then
                  RemList.Add(de.Key, de.Value)
                End If
              Else
                RemList.Add(de.Key, de.Value)
              End If
            End If
          Next
        End If
      End If
      ' Matches are removed in a second pass from RemList because removing keys while enumerating
      ' the SortedList would invalidate the enumerator. A key that fails to go is logged, and the
      ' rest are still removed.
      For Each de In RemList
        Try
          CBObjList.Remove(de.Key)
        Catch ex As Exception
          WriteMon("Error", "In Remove callbacks, could not remove callback " & de.Key.ToString & ", error: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
      Next
      End SyncLock
    Catch
      ' Any other failure ends the call quietly, and entries already removed stay removed.
      Exit Sub
    End Try

  End Sub

#End Region

  ''' <summary>
  ''' Resolves an audio file name to a full path, or logs and returns "" when no file is found.
  ''' </summary>
  Public Function GetWaveFilePath(ByVal fname As String) As String

    Dim full_path As String = ""
    fname = FixPath(fname)

    ' A name containing ":\" or "\\", or starting with "/", is taken as a full path and is not
    ' searched for. FixPath has already turned a leading "/" (and "\\") into "\".
    If InStr(fname, ":\") <> 0 Or InStr(fname, "\\") <> 0 Or fname.StartsWith("\") Then
      ' full path exist ?
      full_path = fname
      ' A full path is returned as given when it exists; a missing one is logged and yields "".
      If Not System.IO.File.Exists(fname) Then
        WriteMon("Error", "Cannot find wave file: " & full_path, "", 0, "HomeSeer", 0, True)
        Return ""
      End If
    Else
      ' standard path
      If System.IO.File.Exists(FixPath(gExePath & "\") & fname) = True Then Return FixPath(gExePath & "\") & fname
      '' CYNOREL - Check HomeSeer Program Folder for Wav File
      full_path = FixPath(gExePath & "\wave\" & fname)
      ' If the file is not directly under gExePath, the wave, scripts and Media subfolders are
      ' tried in that order, then gExePath once more. For example, "chime.wav" present only in
      ' Media resolves to gExePath\Media\chime.wav.
      If Not System.IO.File.Exists(full_path) Then
        '' Check Scripts folder
        full_path = FixPath(gExePath & "\scripts\" & fname)
        If Not System.IO.File.Exists(full_path) Then
          '' Check Media folder
          full_path = FixPath(gExePath & "\Media\" & fname)
          If Not System.IO.File.Exists(full_path) Then
            '' Look in HS Root folder
            full_path = FixPath(gExePath & "\" & fname)
            If Not System.IO.File.Exists(full_path) Then
              WriteMon("Error", "Cannot find audio file, tried Media, scripts, and wave folders: " & fname, "", 0, "HomeSeer", 0, True)
              Return ""
            End If
          End If
        End If
      End If

    End If
    Return full_path

  End Function

  '' #FTP Get("host","username","password","Get(path) ","Put(path)")
  '' Can pass any number of parameters:
  '' ex:  #FTP GET (server; user; password)
  '' ex: #FTP GET (server; user; password; path; filename)

  Public Function FTPFile(ByVal host As String, ByVal username As String, ByVal password As String, ByVal command As String, ByVal Path As String, ByVal local_file As String, ByVal remote_file As String) As String
    ' Returns "" when DEL or RENAME succeeds, the listing joined by CRLF for DIR, an error text on
    ' failure, and otherwise the client's MessageString from the end of the function.
    FTPFile = ""
    Dim cmd As String = ""
    'access the FTP object
    Dim strClient As clsFTP = Nothing
    Dim ErrMes As String = ""

    If String.IsNullOrEmpty(command) Then
      Return "No command given"
    End If

    ' The action is taken from command by MidString with a space delimiter and matched
    ' case-insensitively below. The file names come in through local_file and remote_file.
    cmd = MidString(command, 1, " ")
    If cmd = "" Then Return "No command given"

    Try
      ' Port 21 is fixed here.
      strClient = New clsFTP(host, Path, username, password, 21)
      If strClient.Login Then

        ' When Path is set, the client changes there first, so the DEL, RENAME, PUT and GET names
        ' are relative to it. A failed change closes the connection and returns the server
        ' message.
        If Not Path = "" Then
          ' change to a directory
          If Not strClient.ChangeDirectory(Path) Then
            strClient.CloseConnection()
            Return "ERROR: Unable to change to directory: " & Path & " " & strClient.MessageString
          End If
        End If

        ' Commands other than DIR, DEL, RENAME, PUT and GET do nothing, and the function falls
        ' through to return MessageString.
        Select Case UCase(cmd)
          Case "DIR"
            Try
              FTPFile = Join(strClient.GetFileList("*"), vbCrLf)
              strClient.CloseConnection()
              Exit Function
            Catch ex As Exception
              FTPFile = "DIR ERROR: Unable to get directory: " & strClient.MessageString
              strClient.CloseConnection()
              Exit Function
            End Try
          Case "DEL"
            If strClient.DeleteFile(remote_file) = True Then
              strClient.CloseConnection()
              FTPFile = ""
              Exit Function
            Else
              FTPFile = "DEL ERROR: Unable to delete file: " & strClient.MessageString
              strClient.CloseConnection()
              Exit Function
            End If
          Case "RENAME"
            ' Get(host, user, pass, "renam", "from.wav", "tofrom.wav")
            ' local_file = from file name, remote_file= new file nbame
            If strClient.RenameFile(local_file, remote_file) = True Then
              strClient.CloseConnection()
              FTPFile = ""
              Exit Function
            Else
              FTPFile = "RENAME ERROR: Unable to rename file " & local_file & " : " & strClient.MessageString
              strClient.CloseConnection()
              Exit Function
            End If
          ' PUT and GET switch to binary mode first so file bytes are sent unchanged. For PUT a
          ' failure here aborts; for GET it is ignored and the download is still tried.
          Case "PUT"
            Try
              strClient.SetBinaryMode(True)

            Catch ex As Exception
              FTPFile = "PUT (1) ERROR: " & ex.Message
              Exit Function
            End Try

            ' With no remote_file, the upload keeps the local file's name. PUT and GET errors
            ' return their exception text, while success falls through to return MessageString.
            If remote_file = "" Then
              'need to save to the same name
              Try
                strClient.UploadFile(local_file) 'Upload the file to the FTP server
              Catch ex As Exception
                FTPFile = "PUT (2) ERROR: " & ex.Message
                Exit Function
              End Try
            Else
              Try
                strClient.UploadFile(local_file, remote_file) 'Upload the file to the FTP server
              Catch ex As Exception
                FTPFile = "PUT (3) ERROR: " & ex.Message
                Exit Function
              End Try
            End If
          Case "GET"

            Try
              strClient.SetBinaryMode(True)
            Catch ex As Exception
            End Try
            ' save the file
            Try
              strClient.DownloadFile(remote_file, local_file)
            Catch ex As Exception
              FTPFile = "GET ERROR: " & ex.Message
              Exit Function
            End Try

        End Select

      End If
    Catch ex As Exception
      WriteMon("Error", "FTP Error(" & Erl().ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True)
      ErrMes = "Error: FTP(" & Erl().ToString & "): " & ex.Message
    Finally
      ' The Finally block closes the connection when the client's flag_bool is True. This covers
      ' the PUT and GET paths, which leave the Select without closing.
      If strClient.flag_bool Then strClient.CloseConnection()
    End Try

    ' With no caught exception, the server's last MessageString is returned, so a failed login
    ' also reports through it.
    If String.IsNullOrEmpty(ErrMes) AndAlso strClient IsNot Nothing Then
      Return strClient.MessageString
    Else
      Return ErrMes
    End If

  End Function

  ''' <summary>
  ''' Compares two version number strings.  The form must be y.y.y.y (at least two y'd required)
  ''' supports up to 4 sets of y
  ''' </summary>
  ''' <param name="strFileVersion1">The string file version1.</param>
  ''' <param name="strFileVersion2">The string file version2.</param>
  ''' <returns>
  ''' -1 if FileVersion1 is LESS than FileVersion2
  ''' 0 if FileVersion1 EQUALS FileVersion2
  ''' 1 if FileVersion1 is GREATER than FileVersion2
  ''' </returns>
  ''' <remarks></remarks>
  Public Function CompareFileVersion(ByRef strFileVersion1 As String, ByRef strFileVersion2 As String) As Short
    ' Each part goes through Val, so a non-numeric part counts as 0. Parts are compared left to
    ' right only as far as the shorter string reaches, stopping at the first difference.
    Dim iRetVal As Object = 0
    Dim iFv1 As Short

    Dim sFV1 As String() = Split(strFileVersion1, ".")
    Dim sFV2 As String() = Split(strFileVersion2, ".")

    For iFv1 = 0 To CShort(Math.Min(UBound(sFV1), UBound(sFV2)))
      If (Val(sFV1(iFv1))) > (Val(sFV2(iFv1))) Then
        iRetVal = 1
      ElseIf (Val(sFV1(iFv1))) < (Val(sFV2(iFv1))) Then
        iRetVal = -1
      End If

      If iRetVal <> 0 Then Exit For
    Next iFv1

    ' When the shared parts are equal, the longer version wins only if its last part is non-zero.
    ' For example, "1.2" against "1.2.3" gives -1, while "1.2" against "1.2.0" gives 0.
    If iRetVal = 0 And UBound(sFV2) > UBound(sFV1) And Val(sFV2(UBound(sFV2))) <> 0 Then
      iRetVal = -1
    ElseIf iRetVal = 0 And UBound(sFV1) > UBound(sFV2) And Val(sFV1(UBound(sFV1))) <> 0 Then
      iRetVal = 1
    End If

    CompareFileVersion = CShort(iRetVal)
  End Function

  ''' <summary>
  ''' True only for the Win32NT platform; every other platform, listed or not, leaves the default
  ''' False.
  ''' </summary>
  Public Function IsNT() As Boolean

    Select Case Environment.OSVersion.Platform

      Case PlatformID.Win32NT
        IsNT = True
      Case PlatformID.Win32S
        IsNT = False
      Case PlatformID.Win32Windows
        IsNT = False
      Case PlatformID.WinCE
        IsNT = False
    End Select

  End Function

  ''' <summary>
  ''' Checks to see if a file is free for copy, similar to a sharing violation test
  ''' </summary>
  ''' <param name="fname">The fname.</param>
  ''' <returns>
  ''' True if file is free
  ''' False if file is in use.
  ''' </returns>
  ''' <remarks></remarks>
  Public Function CheckFileFree(ByVal fname As String) As Boolean
    ' Scans the modules loaded by every running process. The file counts as in use when one of
    ' them has the same path, compared ignoring case.
    Dim p As New Process
    Dim pc As ProcessModuleCollection
    Dim i As Short
    Dim pm As ProcessModule
    If My.Computer.FileSystem.FileExists(fname) Then
      Dim ps() As Process = Process.GetProcesses
      ' The scan only runs when more than one process is listed. Processes or modules that cannot
      ' be read are skipped.
      If UBound(ps) > 0 Then
        For i = 0 To CShort(UBound(ps))
          Try
            p = ps(i)
            pc = p.Modules
            For Each pm In pc
              Try
                If pm.FileName.ToLower = fname.ToLower Then
                  WriteMon("Test", "In use by " & pm.ModuleName & " on process " & p.ProcessName, "", 0, "HomeSeer", 0, True)
                  Return False
                End If
              Catch
              End Try
            Next
          Catch ex As Exception
          End Try

        Next
      End If
      ' Reaching here means no loaded module matched, so the file is reported free. A file that
      ' does not exist never gets here and returns the default False.
      Return True
    End If
  End Function

#Region "Webhooks"

  ''' <summary>
  ''' Event form the Device ChangeValue/ChangeStatus API
  ''' </summary>
  ''' <remarks>Events get placed in a queue for a thread to process</remarks>
  Public Sub SendEventWebbHookStatusValueChange(ByVal ref As Integer)

    ' Runs on the caller's thread and only queues the device ref, so the HTTP posting happens on
    ' the worker thread instead.
    Try

      ' Nothing is queued when no webhooks are registered.
      If WebHookList.Count = 0 Then

        Exit Sub

      End If

      ' The queue is capped at 200 refs; further changes are dropped until the worker drains it.
      If whqueue.Count < 200 Then
        whqueue.Enqueue(ref)


        ' The worker thread is started on the first queued change and then loops until shutdown.
        If whth Is Nothing Then

          whth = New Thread(AddressOf WebHookThreadProc)
          whth.Start()

        End If

        ' Setting the signal wakes the worker at once rather than leaving it to wait for its 100
        ' ms timeout.
        WebHookSignal.Set()

      End If

    Catch ex As Exception

    End Try

  End Sub

  Private Sub WebHookThreadProc()

    Do While Not gInShutDown ' primary loop, runs until Scheduler is shut down

      ' The 100 ms timeout lets the loop notice gInShutDown even when no change arrives.
      WebHookSignal.WaitOne(100)

      If whqueue.Count > 0 Then

        Do

          Dim ref As Integer
          Dim ok As Boolean

          ' Drains every queued ref before waiting again. A failed TryDequeue just goes back to
          ' the count check.
          ok = whqueue.TryDequeue(ref)

          If Not ok Then Continue Do

          If WebHookList.Count > 0 Then
            Dim url As String = ""
            ' Each ref is posted to a ToArray snapshot of WebHookList, so changes to the list
            ' during the loop do not affect this pass.
            For Each w As WebHook In WebHookList.ToArray

              Try

                url = w.url

                Dim post As New webhookpostdata
                post.type = "devicechange"
                ' A ref with no matching device is skipped for every webhook.
                Dim d = GetDeviceByRef(ref)
                If d IsNot Nothing Then
                  post.data.ref = ref
                  post.data.name = d.HSName
                  post.data.location = d.HSLocation
                  post.data.location2 = d.HSLocation2
                  post.data.value = d.HSdevValue
                  post.data.status = CAPICode.CAPIGetStatus(ref).Status
                  post.data.last_change = d.HSLast_Change

                  Dim json = New JsonSerializerSettings
                  ' The Microsoft date format writes last_change as a \/Date(...)\/ string.
                  json.DateFormatHandling = DateFormatHandling.MicrosoftDateFormat

                  Dim postdata = JsonConvert.SerializeObject(post, json)

                  ' Each webhook gets its own synchronous POST of the JSON body. The response is
                  ' only closed, not read, and anything that makes GetResponse throw counts as a
                  ' failure.
                  Dim request = CType(System.Net.WebRequest.Create(w.url), System.Net.HttpWebRequest)
                  request.Method = "POST"
                  Dim byteArray() As Byte = Encoding.UTF8.GetBytes(postdata)
                  request.ContentLength = byteArray.Length
                  request.ContentType = "application/json"

                  Dim dataStream As IO.Stream = request.GetRequestStream()
                  dataStream.Write(byteArray, 0, byteArray.Length)
                  dataStream.Close()

                  ' Get the response.
                  Dim response As System.Net.WebResponse = request.GetResponse()
                  response.Close()

                  ' A successful post resets the flag so the next failure for this URL is logged
                  ' again.
                  WebHookErrorMessageDisplayed(w.url) = False

                End If

              Catch ex As Exception

                ' Failures are logged once per URL until a success clears the flag, so an
                ' unreachable endpoint does not add a log line on every device change.
                If Not WebHookErrorMessageDisplayed.ContainsKey(w.url) OrElse Not WebHookErrorMessageDisplayed(w.url) Then
                  WebHookErrorMessageDisplayed(w.url) = True
                  WriteMon(ELogType.Warning, "HomeSeer", "Posting to webhook failed: " & ex.Message & " URL: " & url)
                End If
              End Try

            Next
          End If

        Loop While whqueue.Count > 0

      End If

    Loop

  End Sub

#End Region

#Region "Raise Event Stubs"

  ''' <summary>
  ''' Registers an in-process object and method name for one event type; values not defined in
  ''' HSEvent are ignored.
  ''' </summary>
  Friend Sub RegisterLocalEventCB(ByVal evtype As Enums.HSEvent, ByRef CallbackObject As Object, ByVal CallBackFunction As String)

    If Not [Enum].IsDefined(GetType(Enums.HSEvent), evtype) Then Return
    Dim hcb As New objcb
    hcb.PIName = ""
    hcb.PIInstance = ""
    hcb.evtype = evtype ' callback only on specific events
    hcb.Script = ""
    hcb.LocalObject = CallbackObject
    hcb.LocalFunction = CallBackFunction
    SyncLock CBObjList.SyncRoot
      Try
        ' The key combines method name and event type, e.g. "KOnChange_CONFIG_CHANGE". Registering
        ' the same pair again removes the old entry and adds the new one, so the latest object
        ' wins.
        CBObjList.Add("K" & CallBackFunction & "_" & evtype.ToString, hcb) ' just to assign a key
      Catch ex As ArgumentException
        Try
          CBObjList.Remove("K" & CallBackFunction & "_" & evtype.ToString)
        Catch
        End Try
        Try
          CBObjList.Add("K" & CallBackFunction & "_" & evtype.ToString, hcb) ' just to assign a key
        Catch
        End Try
      End Try
    End SyncLock

  End Sub

  ''' <summary>
  ''' Records that a plugin instance wants generic events of one type; a blank type or plugin name
  ''' is ignored.
  ''' </summary>
  Friend Sub RegisterGenericEventCB_Real(ByVal GenericType As String, ByVal PIName As String, ByVal PIInstance As String)

    If String.IsNullOrEmpty(GenericType) Then Return
    If PIName Is Nothing OrElse String.IsNullOrEmpty(PIName.Trim) Then Return

    Dim hcb As objcb = Nothing

    hcb = New objcb
    hcb.PIName = PIName ' PlugIn Name 
    hcb.PIInstance = PIInstance ' Plugin Instance
    hcb.evtype = Enums.HSEvent.GENERIC_EVENT ' callback only on specific events
    ' Generic types are stored trimmed and lower-case so lookups ignore case. "*" acts as a
    ' wildcard in RaiseGenericEventCB_Real.
    hcb.GenericType = GenericType.Trim.ToLower

    SyncLock CBObjList.SyncRoot
      Try
        ' The key format is K{PIName}:{PIInstance}-GENERIC_EVENT-{type}. A duplicate registration
        ' throws ArgumentException, and the existing entry is kept.
        CBObjList.Add("K" & hcb.PIName & ":" & hcb.PIInstance & "-" & Enums.HSEvent.GENERIC_EVENT.ToString & "-" & hcb.GenericType, hcb) ' just to assign a key
      Catch ex As ArgumentException
      End Try
    End SyncLock

  End Sub

  Friend Sub UnRegisterGenericEventCB_Real(ByVal GenericType As String, ByVal PIName As String, ByVal PIInstance As String)

    If GenericType Is Nothing OrElse PIName Is Nothing Then Return
    If String.IsNullOrEmpty(GenericType.Trim) OrElse String.IsNullOrEmpty(PIName.Trim) Then Return

    ' Builds the same key as the register call, so PIName and PIInstance must match what was
    ' registered; only the type is normalised.
    Dim CBkey = "K" & PIName & ":" & PIInstance & "-" & Enums.HSEvent.GENERIC_EVENT.ToString & "-" & GenericType.Trim.ToLower

    If CBObjList Is Nothing OrElse CBObjList.Count = 0 Then Return

    SyncLock CBObjList.SyncRoot
      If CBObjList.ContainsKey(CBkey) Then
        Try
          CBObjList.Remove(CBkey)
        Catch ex As Exception
        End Try
      End If
    End SyncLock

  End Sub

  ''' <summary>
  ''' Raises a generic event from a plugin only when at least one generic registration matches its
  ''' type or is "*".
  ''' </summary>
  Friend Sub RaiseGenericEventCB_Real(ByVal GenericType As String, ByVal Parms() As Object, ByVal PIName As String)


    If GenericType Is Nothing OrElse String.IsNullOrEmpty(GenericType.Trim) Then Return
    If PIName Is Nothing OrElse String.IsNullOrEmpty(PIName.Trim) Then Return

    Dim hcb As objcb = Nothing
    Dim SendParms() As Object

    Try
      'redim the array to add 2 parms
      If Parms Is Nothing Then
        ' SendParms holds the type, then the plugin name, then the caller's values. For example,
        ' Parms {5, "x"} gives {GenericType, PIName, 5, "x"}, and Nothing gives just the first
        ' two.
        ReDim SendParms(1)
      ElseIf Parms.Length < 0 Then
        ReDim SendParms(1)
      Else
        ReDim SendParms(UBound(Parms) + 2)
      End If
      SendParms(0) = GenericType ' add the function name as the first parm for the script
      SendParms(1) = PIName 'add the pi name as the 2nd parm
      For i = 2 To UBound(SendParms)
        SendParms(i) = Parms(i - 2)
      Next

    Catch ex As Exception
      Exit Sub
    End Try

    If SendParms Is Nothing Then Exit Sub
    If SendParms.Length < 2 Then Exit Sub
    If SendParms(0) Is Nothing Then Exit Sub
    If SendParms(1) Is Nothing Then Exit Sub


    ' The list acts as a gate: the first matching registration sends the event once through
    ' SetGenericTypeEvent and the scan stops. Several matching registrations therefore still
    ' produce a single send.
    SyncLock CBObjList.SyncRoot
      For i = 0 To CBObjList.Count - 1
        hcb = CType(CBObjList.GetByIndex(i), objcb)
        ' The comparison uses the lowered type because registrations store it lowered. The raw
        ' GenericType is still what goes out in SendParms(0).
        If hcb IsNot Nothing AndAlso hcb.evtype = Convert.ToInt32(Enums.HSEvent.GENERIC_EVENT) AndAlso ((hcb.GenericType = GenericType.Trim.ToLower) Or (hcb.GenericType.Trim = "*")) Then

          Try
            SetGenericTypeEvent(SendParms)
            Exit For
          Catch ex As Exception
          End Try
        End If
      Next
    End SyncLock

  End Sub

  ''' <summary>
  ''' Prepends the GENERIC_EVENT code and forwards the rest to HomeSeer; Parms(0) must hold a
  ''' non-blank generic type.
  ''' </summary>
  Public Sub SetGenericTypeEvent(ByVal Parms() As Object)

    If Parms Is Nothing Then Return
    If Parms.Length < 0 Then Return
    If Parms(0) Is Nothing Then Return
    If Parms(0).ToString.Trim = "" Then Exit Sub

    ' parms(0) is GenericType

    Dim iparmsleng As Integer = UBound(Parms) + 1
    ' hsparms is one longer than Parms. A 4-item Parms yields 5 slots: index 0 holds the event
    ' code, and 1 to 4 hold the shifted parameters.
    Dim hsparms(iparmsleng) As Object
    Try
      hsparms(0) = Convert.ToInt32(Enums.HSEvent.GENERIC_EVENT) ' event type
      For i = 1 To iparmsleng
        hsparms(i) = Parms(i - 1)
      Next

      ' The array is built before the hsiface check, so a missing interface simply drops the
      ' event.
      If hsiface Is Nothing Then Return
      hsiface.SendEventCallBack(Enums.HSEvent.GENERIC_EVENT, hsparms)

    Catch ex As Exception
      If gInShutDown = False Then WriteMon("Error", "In SetGenericTypeEvent: " & ex.Message, "", 0, "", 0, False)
    End Try

  End Sub

  ''' <summary>
  ''' Follows the same layout as the other raise stubs, with the event code at element 0 and payload
  ''' after it. Here mode is stored as the enum value itself, not converted to Integer.
  ''' </summary>
  Public Sub BackupChangeEvent(ByVal mode As Enums.eBackupChangeEvent)

    Dim hsparms(1) As Object
    Try
      hsparms(0) = Convert.ToInt32(Enums.HSEvent.BACKUP_CHANGED)
      hsparms(1) = mode

      If hsiface Is Nothing Then Return

      hsiface.SendEventCallBack(Enums.HSEvent.BACKUP_CHANGED, hsparms)

    Catch ex As Exception
      If gInShutDown = False Then WriteMon("Error", "In BackupChangeEvent: " & ex.Message, "", 0, "", 0, False)
    End Try

  End Sub

  Public Sub SetSetupChangeEvent(ByVal section As String, ByVal key As String, ByVal value As String)

    ' The payload is section, key and value in positions 1 to 3.
    Dim hsparms(3) As Object
    Try
      hsparms(0) = Convert.ToInt32(Enums.HSEvent.SETUP_CHANGED)
      hsparms(1) = section
      hsparms(2) = key
      hsparms(3) = value

      If hsiface Is Nothing Then Return

      hsiface.SendEventCallBack(Enums.HSEvent.SETUP_CHANGED, hsparms)

    Catch ex As Exception
      If gInShutDown = False Then WriteMon("Error", "In SetSetupChangeEvent: " & ex.Message, "", 0, "", 0, False)
    End Try

  End Sub

  Public Sub SetConfigChangeEvent(ByVal cond_type As ConfigChangeType, ByVal id As Integer, ByVal dev_or_ev_ref As Integer, ByVal DAC As Delete_Add_Change, ByVal WhatChanged As String)

    ' Enum arguments are converted to Int32. The slots hold the code, change type, id, device or
    ' event ref, the Delete_Add_Change kind and the change text.
    Dim hsparms(5) As Object
    Try

      hsparms(0) = Convert.ToInt32(Enums.HSEvent.CONFIG_CHANGE)
      hsparms(1) = Convert.ToInt32(cond_type)
      hsparms(2) = id
      hsparms(3) = dev_or_ev_ref
      hsparms(4) = Convert.ToInt32(DAC)
      hsparms(5) = WhatChanged

      If hsiface Is Nothing Then Return

      hsiface.SendEventCallBack(Enums.HSEvent.CONFIG_CHANGE, hsparms)

    Catch ex As Exception
      If gInShutDown = False Then WriteMon("Error", "In SetConfigChangeEvent: " & ex.Message, "", 0, "", 0, False)
    End Try

  End Sub

#End Region

End Module
