' Gathers shared helpers: INI settings stored under the Config folder beside the executable,
' temperature conversion, hex formatting of bytes, listing config files, launching programs on
' worker threads, a grid of used letter/number device codes, and process and thread diagnostics.
' Settings calls go either to the shared gSettingsINI object (empty file name) or to a new
' CiniFile bound to Config\<name>. Writes and deletes are skipped while gPauseSystem is set.
' LaunchApp records each started thread in gEventThreads under gEventThreadsLock, and
' DumpProcesses reads that list under the same lock. CodesAvailable builds the grid that
' CodesAvailableFormat turns into HTML.
Imports System.IO
Imports System.Threading
Imports HomeSeerAPI
Imports Microsoft.Win32
Imports Scheduler.Classes

Partial Module Global_Utils

    ''' <summary>
    ''' Maps each listed dvMISC flag to a display label. Any other value, such as a combination of
    ''' flags, falls through to CStr of the enum value.
    ''' </summary>
    Friend Function dvMISCName(Misc As Enums.dvMISC) As String
        Select Case Misc
            Case Enums.dvMISC.GEN_VOICE_CMD
                Return "Generate Voice Command"
            Case Enums.dvMISC.CONTROL_POPUP
                Return "Control Pop-Up"
            Case Enums.dvMISC.NO_LOG
                Return "No Graphics Display"
            Case Enums.dvMISC.HIDDEN_FROM_UI
                Return "Hidden"
            Case Enums.dvMISC.POWERFAIL
                Return "Include in Powerfail Recovery"
            Case Enums.dvMISC.DONTLOG_STATUS
                Return "Do Not Log"
            Case Enums.dvMISC.NO_STATUS_TRIGGER
                Return "No Status Trigger"
            Case Enums.dvMISC.SHOW_VALUES
                Return "Show Values"
            Case Enums.dvMISC.STATUS_ONLY
                Return "Status Only"
            Case Enums.dvMISC.VOICE_CMD_CONFIRM
                Return "Confirm Voice Command"
            Case Else
                Return CStr(Misc)
        End Select
    End Function

    ''' <summary>
    ''' Computes (F - 32) / 9 * 5 in three steps, e.g. 212 -&gt; 180 -&gt; 20 -&gt; 100, and reports
    ''' "C" through ScaleText. If anything throws, the input comes back unchanged with ScaleText
    ''' "F", so callers can tell from ScaleText whether a conversion happened.
    ''' </summary>
    Public Function Convert_F_to_C(F As Double, ByRef ScaleText As String) As Double
        'Converts degrees F to degrees C

        Try
            Convert_F_to_C = F - 32

            Convert_F_to_C /= 9

            Convert_F_to_C *= 5

            ScaleText = "C"
        Catch ex As Exception
            Convert_F_to_C = F
            ScaleText = "F"
        End Try

    End Function
    ''' <summary>
    ''' Computes 1.8 * C + 32, e.g. 100 -&gt; 180 -&gt; 212, and reports "F". On an exception it
    ''' returns C unchanged and reports "C".
    ''' </summary>
    Public Function Convert_C_to_F(C As Double, ByRef ScaleText As String) As Double
        'Converts degrees C to degrees F

        Try
            Convert_C_to_F = 1.8 * C
            Convert_C_to_F += 32
            ScaleText = "F"
        Catch ex As Exception
            Convert_C_to_F = C
            ScaleText = "C"
        End Try

    End Function
    ''' <summary>
    ''' Finds the process that owns the window, opens it, terminates it with exit code 0, and then
    ''' closes the raw handle. None of the Win32 results are checked, so the monitor entry is
    ''' written whether or not the kill worked.
    ''' </summary>
    Public Sub KillProcess(ByRef hwnd As Integer)
        Dim result As Integer
        Dim ProcessHandle As Integer
        Dim PI As Integer
        Const PROCESS_ALL_ACCESS = &H1F0FFF

        ' PI is filled by reference with the owning process id; the returned value in result is
        ' not used afterwards.
        result = GetWindowThreadProcessId(hwnd, PI)
        ProcessHandle = OpenProcess(PROCESS_ALL_ACCESS, False, PI)
        TerminateProcess(ProcessHandle, 0)
        ' Wrapping the raw handle in a SafeWaitHandle with ownsHandle True and disposing it closes
        ' the handle that OpenProcess returned.
        Call New Microsoft.Win32.SafeHandles.SafeWaitHandle(New IntPtr(ProcessHandle), True).Dispose()
        WriteMon("System", "Killed HomeSeer Phone process", "", 0, "HomeSeer", 0, True)
    End Sub
    ''' <summary>
    ''' Nothing or an empty array gives "". Hex produces upper-case digits, so bytes 0x0A, 0xFF
    ''' become "0A-FF".
    ''' </summary>
    Public Function BytesToDebugString(bte() As Byte) As String
        ' converts bytes to string in hex format seperated by dashes
        ' example  10-22-cc-ff   for bytes 10,22,cc,ff
        Dim sRet As String = ""
        Dim sTmp As String = ""

        If bte Is Nothing Then Return ""

        If bte.Length < 1 Then Return ""

        For i As Integer = 0 To bte.Length - 1

            sTmp = Hex(bte(i))
            ' Pads single-digit values, e.g. 0x0A gives "A" and then "0A", so each byte takes
            ' exactly two characters.
            sTmp = sTmp.PadLeft(2, "0"c)

            ' sRet is empty only before the first byte, because every piece is at least two
            ' characters long. The first byte therefore gets no leading dash.
            If sRet.Trim = "" Then
                sRet = sTmp
            Else
                sRet = sRet & "-" & sTmp
            End If

        Next

        Return sRet

    End Function
#Region "Preferred Save Setting With File"
    ' This Save Setting routine can be used to save any setting to
    ' any file in the format of .ini
    ' It can be used along with the GetSetting below for custom .ini files
    ' but be sure to always get and save the settings with the same file
    Public Sub SaveSettingWithFile(loc_Renamed As String, section As String, key As String, Value As String, FileName As String)
        ' The loc_Renamed argument is ignored; the call goes to the four-argument overload.
        SaveSettingWithFile(section, key, Value, FileName)
        Exit Sub
    End Sub

    ''' <summary>
    ''' An empty FileName writes through the shared gSettingsINI; any other name writes through a
    ''' new CiniFile for Config\FileName under the executable's folder. Exceptions are logged to the
    ''' monitor, not rethrown, so callers cannot tell that a write failed.
    ''' </summary>
    Public Sub SaveSettingWithFile(section As String, key As String, Value As String, FileName As String)
        Dim ExePath As String
        Dim Config_File As String


        Try
            ' An empty section, or a paused system, makes the save a silent no-op.
            If section = "" Or gPauseSystem = True Then Exit Sub

            ' A Nothing value is stored as an empty string. A later GetSettingWithFile then
            ' returns its default for this key.
            If Value Is Nothing Then Value = ""

            ' The trailing separator is trimmed, so "C:\App\" becomes "C:\App" and the "\Config\" appended
            ' below isn't doubled (under mono-service BaseDirectory has no trailing separator).
            ExePath = System.AppDomain.CurrentDomain.BaseDirectory.TrimEnd(System.IO.Path.DirectorySeparatorChar) 'path to .exe
            Config_File = ""

            If FileName <> "" Then
                Config_File = ExePath & "\Config\" & FileName
                Dim INI As New CiniFile
                INI.INIFile = Config_File
                INI.WriteFile(section, key, Value)
            Else
                ' Save to the Config Class
                Config_File = ExePath & "\Config\settings.ini"
                gSettingsINI.WriteFile(section, key, Value)
            End If


        Catch ex As Exception
            WriteMon("Error", "In SaveSettingWithFile: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same routing and the same empty-section and pause guards as SaveSettingWithFile,
    ''' but removes the key through DeleteSetting.
    ''' </summary>
    Public Sub DeleteSettingWithFile(section As String, key As String, FileName As String)
        Dim ExePath As String
        Dim Config_File As String


        Try
            If section = "" Or gPauseSystem = True Then Exit Sub


            ExePath = System.AppDomain.CurrentDomain.BaseDirectory.TrimEnd(System.IO.Path.DirectorySeparatorChar) 'path to .exe
            Config_File = ""

            If FileName <> "" Then
                Config_File = ExePath & "\Config\" & FileName
                Dim INI As New CiniFile
                INI.INIFile = Config_File
                INI.DeleteSetting(section, key)
            Else
                ' Delete from the Config Class
                Config_File = ExePath & "\Config\settings.ini"
                gSettingsINI.DeleteSetting(section, key)
            End If


        Catch ex As Exception
            WriteMon("Error", "In SaveSettingWithFile: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

    ''' <summary>
    ''' strLoc is not used. The lookup has no gPauseSystem check, so reads still work while saves
    ''' and deletes are paused.
    ''' </summary>
    Public Function GetSettingWithFile(strLoc As String, strSection As String, strKey As String, strDefault As String, strFileName As String) As String
        ' This Get Setting Routine can be used to get any setting from
        ' any file in the format of .ini
        ' It can be used along with the SaveSetting above for custom .ini files
        ' but be sure to always get and save the settings with the same file

        Dim strTempValue = ""
        Dim ExePath As String
        Dim Config_File As String

        Try
            ExePath = System.AppDomain.CurrentDomain.BaseDirectory.TrimEnd(System.IO.Path.DirectorySeparatorChar) 'path to .exe
            Config_File = ""

            If strFileName <> "" Then
                Config_File = ExePath & "\Config\" & strFileName
                Dim INI As New CiniFile
                INI.INIFile = Config_File
                strTempValue = INI.GetFile(strSection, strKey)
            Else
                ' Get from the Config Class
                Config_File = ExePath & "\Config\settings.ini"
                ' Before gSettingsINI exists, the main settings.ini is read directly through a
                ' temporary CiniFile.
                If gSettingsINI Is Nothing Then  ' Safety check
                    Dim INI As New CiniFile
                    INI.INIFile = Config_File
                    strTempValue = INI.GetFile(strSection, strKey)
                Else
                    strTempValue = gSettingsINI.GetFile(strSection, strKey)
                End If
            End If

            ' A missing key and a key stored as "" both return strDefault. For example, an absent
            ' key with default "5" returns "5", so an empty stored value cannot be told apart from
            ' no value.
            If strTempValue = "" Then
                strTempValue = strDefault
            End If

            GetSettingWithFile = strTempValue
        Catch ex As Exception
            ' Nothing section or key names are replaced only so the log message can be built; the
            ' caller still gets strDefault.
            If strSection Is Nothing Then strSection = "NOTHING"
            If strKey Is Nothing Then strKey = "NOTHING"

            WriteMon("Error", "In GetSettingsWithFile, section: " & strSection & " key: " & strKey & "->" & ex.Message, "", 0, "HomeSeer", 0, True)
            Return strDefault
        End Try

    End Function
    ''' <summary>
    ''' not_used is ignored. Both branches behave the same, because an empty inifile already routes
    ''' to gSettingsINI. CStr turns the value into text, and a Nothing value ends up saved as "".
    ''' </summary>
    Public Sub SaveConfigSetting(not_used As String, section As String, key As String, Value As Object, Optional notify As Boolean = False, Optional inifile As String = "")
        If inifile = "" Then
            SaveSettingWithFile(section, key, CStr(Value), "")
        Else
            SaveSettingWithFile(section, key, CStr(Value), inifile)
        End If

        ' The change event fires even when SaveSettingWithFile skipped the write because section
        ' was empty or the system was paused.
        If notify Then
            SetSetupChangeEvent(section, key, CStr(Value))
        End If
    End Sub
    ''' <summary>
    ''' Always reads the main settings file; loc is forwarded but not used there.
    ''' </summary>
    Public Function GetConfigSetting(loc As String, section As String, key As String, Optional defaultval As String = "") As String
        Return GetSettingWithFile(loc, section, key, defaultval, "")
    End Function
    ''' <summary>
    ''' Has an empty body, so calling it has no effect.
    ''' </summary>
    Public Sub ResetServer()
    End Sub

    ''' <summary>
    ''' Returns name/full-path pairs for each *.ZWave file in Config, followed by zwave_nodes.txt
    ''' when it is present.
    ''' </summary>
    Friend Function Get_ZWave_Files() As Pair()
        Dim ZF() As Pair
        Dim f As System.IO.FileInfo
        Dim d As New System.IO.DirectoryInfo(FixPath(gExePath & "\Config"))
        Dim Fs() As System.IO.FileInfo
        Dim n As Integer

        Fs = d.GetFiles("*.ZWave")
        n = 0
        ' With no .ZWave files the array still holds one blank pair, so callers never receive an
        ' empty array.
        If Fs.Length = 0 Then
            ReDim ZF(0)
            ZF(0).Name = ""
            ZF(0).Value = ""
        Else
            ReDim ZF(Fs.Length - 1)
        End If
        For Each f In Fs
            ZF(n).Name = f.Name
            ZF(n).Value = FixPath(gExePath & "\Config\" & f.Name)
            n += 1
        Next

        'Look for new zwave nodes file
        Fs = d.GetFiles("zwave_nodes.txt")
        If Fs.Length > 0 Then
            ' Grows the array to index n. With three .ZWave files, n is 3 and the nodes file lands
            ' at index 3. With none, n is 0, so the blank placeholder is overwritten instead.
            ReDim Preserve ZF(n)
            For Each f In Fs
                ZF(n).Name = f.Name
                ZF(n).Value = FixPath(gExePath & "\Config\" & f.Name)
                n += 1
            Next
        End If
        Return ZF
    End Function

    ''' <summary>
    ''' Reads the default value of the App Paths registry entry under HKEY_LOCAL_MACHINE. Any
    ''' failure, including a missing key that leaves K as Nothing, returns "".
    ''' </summary>
    Public Function IEPath() As String
        Dim s As String
        Dim K As RegistryKey

        s = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\IEXPLORE.EXE"

        Try
            K = Registry.LocalMachine.OpenSubKey(s, False)
            IEPath = CStr(K.GetValue(""))
            K.Close()
        Catch ex As Exception
            IEPath = ""
        End Try

        Return IEPath

    End Function
    ''' <summary>
    ''' Caches the registry lookup in gIEAppPath. Because an empty result leaves it "", the lookup
    ''' is retried on every call until it succeeds.
    ''' </summary>
    Public Sub HyperJump(url As String)
        If gIEAppPath = "" Then gIEAppPath = IEPath()

        ' Only when gUseIEBrowser is set and the executable path is known is that program started
        ' with "-new" and the URL. Otherwise the URL itself is passed to LaunchApp as the file to
        ' start.
        If gUseIEBrowser Then
            If gIEAppPath <> "" Then
                LaunchApp(gIEAppPath, "-new " & url, "", ProcessPriorityClass.Normal)
            Else
                LaunchApp(url, "", "", ProcessPriorityClass.Normal)
            End If
        Else
            LaunchApp(url, "", "", ProcessPriorityClass.Normal)
        End If

    End Sub

    ''' <summary>
    ''' The launch runs on a new thread running clsLaunchApp.LaunchAppThread, so the caller does not
    ''' wait for the program. Errors raised while setting up the thread are logged, not rethrown.
    ''' </summary>
    Public Function LaunchApp(file As String, Optional params As String = "", Optional directory As String = "", Optional DefPri As ProcessPriorityClass = ProcessPriorityClass.BelowNormal) As Integer
        Dim t As Thread
        Try

            ' The check is case-insensitive but matches only the bare file name, not a path ending
            ' in that name.
            If file.ToLower = "speaker.exe" Then
                ' speaker.exe hangs if directory is not set
                If directory Is Nothing OrElse directory = "" Then
                    directory = gExePath
                End If
            End If


            Dim o As New clsLaunchApp
            ' The fields are set after the thread is created but before Start, so the worker sees
            ' all of them.
            t = New Thread(AddressOf o.LaunchAppThread)
            o.DefPri = DefPri
            o.file = file
            o.params = params
            o.directory = directory


            ' The name combines GTS() with the file name and becomes the thread's key in
            ' gEventThreads, where DumpProcesses later reports it.
            t.Name = "Launch_" & GTS() & "_" & file

            t.Start()

            ' Uses the same lock DumpProcesses takes while reading gEventThreads.
            SyncLock gEventThreadsLock
                gEventThreads.Add(t.Name, t)
            End SyncLock

        Catch ex As Exception
            WriteMon("Error", "Launching application: " & file & "->" & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Function
    ''' <summary>
    ''' Row i stands for letter Chr(64 + i), e.g. 1 = A and 26 = Z, and column n for number n from 1
    ''' to 999. Every cell starts free, then each device's HSCode clears its cell. With no device
    ''' list, an empty list, or no enumerator, every code comes back free.
    ''' </summary>
    Friend Function CodesAvailable() As Boolean(,)
        ' return true for each house code/device code combination that is free
        ' return false for each house code/device code combination that is used
        ' wastes a little memory by using the first element of each array for [0,n] and [n,0], n=index of 1 to 26, 1 to 999
        Dim C(26, 999) As Boolean
        Dim dvEn As clsDeviceEnumeration
        Dim dv As DeviceClass
        Dim hcode As Integer
        Dim dcode As Integer
        Dim sCode As String

        For i As Integer = 1 To 26
            For n As Integer = 1 To 999
                C(i, n) = True
            Next
        Next

        If DeviceListSync Is Nothing Then Return C
        If DeviceListSync.Count < 1 Then Return C

        dvEn = Nothing
        dvEn = DV_Request(DeviceList_Request.Get_Enumerator, "")

        If dvEn Is Nothing Then Return C

        dv = Nothing

        While (Not dvEn.Finished)

            dv = dvEn.GetNext

            ' Devices without a code, or with a blank one, are skipped.
            If dv Is Nothing OrElse dv.HSCode Is Nothing OrElse String.IsNullOrEmpty(dv.HSCode.Trim) Then
                Continue While
            End If

            ' Trim and ToUpper make " c7 " and "C7" map to the same cell.
            sCode = dv.HSCode.Trim.ToUpper()

            hcode = Asc(sCode.Substring(0, 1))
            If hcode < Asc("A"c) Then Continue While
            If hcode > Asc("Z"c) Then Continue While

            ' Subtracting 64 turns "A" (65) into row 1 and "Z" (90) into row 26. "C7" therefore
            ' becomes row 3, column 7.
            hcode -= Asc("A"c) - 1

            Try
                ' Val reads only the leading numeric part, so "12X" gives 12 and "X" gives 0,
                ' which the next check rejects. A value too large for CInt throws and is skipped.
                dcode = CInt(Val(sCode.Substring(1).Trim))
            Catch ex As Exception
                Continue While
            End Try
            If dcode < 1 Then Continue While
            If dcode > 999 Then Continue While

            Try
                C(hcode, dcode) = False
            Catch ex As Exception

            End Try
        End While

        Return C
    End Function

    ''' <summary>
    ''' Builds HTML with one line per letter: the letter in bold, four non-breaking spaces, then the
    ''' free numbers. Unbroken runs are shown as ranges. If letter A is free everywhere except 5,
    ''' the line reads "1-4, 6-999". If all of A is free, it reads "1-999". The array must reach
    ''' index 26 in its first dimension and 999 in its second, or an error text is returned.
    ''' </summary>
    Friend Function CodesAvailableFormat(ByRef Codes(,) As Boolean) As String
        Dim sb As Text.StringBuilder
        Dim currx As Integer
        Dim FirstX As Integer
        Dim SPX As Integer
        Dim FirstFound As Boolean
        Dim ContinousRun As Boolean
        Dim s As String
        Dim hch As Integer, dch As Integer 'house code and device code indexes, respectively

        If Codes Is Nothing Then Return "Error, Codes passed to the format function were NOTHING"
        If UBound(Codes, 1) < 26 Then Return "Error, the letter code index to the codes array passed to the format function was < 26"
        If UBound(Codes, 2) < 999 Then Return "Error, the device code index to the codes array passed to the format function was < " & Device_Constants.MAX_DEVICE_CODES.ToString

        sb = New Text.StringBuilder
        FirstFound = False
        ContinousRun = True

        ' currx roughly counts the characters on the current output line; it is reset per letter
        ' and after each wrap.
        For hch = 1 To 26
            FirstX = 1
            currx = 0
            FirstFound = True
            SPX = 1


            s = "<b>" & Chr(hch + 64) & "</b>"
            sb.Append(s)
            sb.Append(AddNBSP(4))

            For dch = 1 To 999

                ' Codes 1 and 999 are always treated as run boundaries, so a line always starts
                ' with the first free code and closes its last run with "999".
                If dch = 1 Then FirstFound = True

                If dch = 999 Then FirstFound = True


                ' Free codes inside a run only advance FirstX; output happens just at the first
                ' free code after a used one, or at a boundary.
                If Codes(hch, dch) Then

                    If FirstFound Then

                        If Codes(hch, dch) Then

                            If dch <> 1 Then

                                ' A run that is only the single code already printed (FirstX still
                                ' equals SPX) gets no "-". A free 6 followed by a used 7 prints as
                                ' "6", not "6-6".
                                If ContinousRun AndAlso FirstX = SPX Then ContinousRun = False
                                If ContinousRun Then
                                    sb.Append("-")
                                    currx += 1
                                    ContinousRun = False
                                End If

                                ' Closes the previous run with its last free code, e.g. "-4". At
                                ' 999 this is skipped because 999 itself is printed below.
                                If dch <> 999 Then
                                    If FirstX <> SPX Then
                                        s = FirstX.ToString
                                        sb.Append(s)
                                        currx += s.Length
                                    End If
                                End If

                            End If


                        End If

                        ' SPX is 1 only before the first group of a letter, so the first number
                        ' gets no leading comma. Later groups get ", " and record their starting
                        ' code in SPX.
                        If SPX <> 1 AndAlso dch <> 999 Then
                            sb.Append("," & AddNBSP(1))
                            currx += 2
                            SPX = dch
                        Else
                            SPX = 999999
                        End If

                        ' Once the line passes about 100 characters, a line break and indent go in
                        ' before the next number.
                        If currx > 100 Then
                            sb.Append("<br>" & vbCrLf & AddNBSP(4))
                            currx = 0
                        End If

                        s = dch.ToString
                        sb.Append(s)

                        currx += s.Length

                        If dch <> 999 Then ContinousRun = True

                        FirstX = dch
                        FirstFound = False
                    Else
                        FirstX = dch
                    End If 'firstfound
                Else
                    FirstFound = True

                End If


NextCheck:
                'these have to go down here in case all 99 codes are available for a given letter
                If currx > 100 Then
                    ' Forcing FirstFound makes the next free code end the current run and be
                    ' printed. This lets a long stretch wrap rather than run past the limit.
                    FirstFound = True

                End If
            Next

            sb.Append("<br>" & vbCrLf)
        Next

        Return sb.ToString

    End Function

#End Region
    ''' <summary>
    ''' Collects the program's known threads and every thread in gEventThreads into TCheck, sorted
    ''' by name. It then reports processes whose name matches the host name in the code, that
    ''' process's modules containing "HSPI_", its OS threads, and the collected managed threads.
    ''' With ReturnString True, the lines are gathered with a time stamp and tabs and returned;
    ''' otherwise each goes to WriteMon and Nothing is returned.
    ''' </summary>
    Public Function DumpProcesses(Optional ReturnString As Boolean = False) As String()
        Dim i, n As Integer
        Dim PS As String = ""
        Dim plist() As Process
        Dim pt As ProcessThread
        Dim pSelf As Process = Nothing
        Dim thrd As Thread
        Dim TCheck As New SortedList
        Dim th As Thread = Nothing
        Dim PModules As ProcessModuleCollection
        Dim PModule As ProcessModule
        Dim AllLines As New List(Of String)

        Try
            'Dump thread status to monitor
            th = gPISC_Ref.StartThread
            ' SortedList.Add throws on a duplicate or Nothing key. The first such failure skips
            ' the rest of the collection through the outer Catch, leaving TCheck partly filled.
            If Not th Is Nothing Then TCheck.Add(th.Name, th)

            th = HTTPServerThread
            If Not th Is Nothing Then TCheck.Add(th.Name, th)

            th = Trigger.SchedulerThread
            If Not th Is Nothing Then TCheck.Add(th.Name, th)


            th = gSendEmail.gSendMailThread
            If Not th Is Nothing Then TCheck.Add(th.Name, th)

            th = gLogThread
            If Not th Is Nothing Then TCheck.Add(th.Name, th)

            th = gPOPMail.PopThread
            If Not th Is Nothing Then TCheck.Add(th.Name, th)

            th = ExecCommand.gExecThread
            If Not th Is Nothing Then TCheck.Add(th.Name, th)

            th = ThreadCheckThread
            If Not th Is Nothing Then TCheck.Add(th.Name, th)

            n = 0
            ' Uses the same lock LaunchApp holds while adding to gEventThreads.
            SyncLock gEventThreadsLock
                While n < gEventThreads.Count

                    thrd = CType(gEventThreads.GetByIndex(n), Thread)
                    If Not thrd Is Nothing Then
                        TCheck.Add(thrd.Name, thrd)
                    End If

                    n += 1
                End While
            End SyncLock
        Catch ex As Exception
            WriteMon("Error", "DumpProcesses thread collection error " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try


        plist = Process.GetProcesses()
        If Not ReturnString Then
            WriteMon("---------", "Dumping HOMESEER process information.....", "", 0, "HomeSeer", 0, True)
        End If
        If UBound(plist) > 0 Then
            For i = 0 To UBound(plist)
                Try


                    PS = "Process ID:" & plist(i).Id.ToString
                    PS = PS & ", Name:" & plist(i).ProcessName
                    PS = PS & ", BPri:" & plist(i).BasePriority.ToString
                    PS = PS & ", PCls:" & plist(i).PriorityClass.ToString
                    PS = PS & ", Title:" & plist(i).MainWindowTitle
                    PS = PS & ", NP/P Mem:" & plist(i).NonpagedSystemMemorySize64.ToString & "/" & plist(i).PagedSystemMemorySize64.ToString
                    PS = PS & ", Resp:" & plist(i).Responding.ToString
                    PS = PS & ", Start:" & FormatDateTime(plist(i).StartTime, DateFormat.GeneralDate)
                    PS = PS & ", TCount:" & plist(i).Threads.Count.ToString
                    PS = PS & ", TPTime(s):" & plist(i).TotalProcessorTime.TotalSeconds.ToString
                    ' Only matching processes are reported. pSelf ends up as the last match and is
                    ' used by the module and thread sections below.
                    If plist(i).ProcessName.Trim.ToUpper = "HOMESEER" Then
                        If ReturnString Then
                            AllLines.Add(Format(Now, "hh:mm:ss:ffff") & vbTab & "Process" & vbTab & PS)
                        Else
                            WriteMon("Process", PS, "", 0, "HomeSeer", 0, True)
                        End If
                        pSelf = CType(plist(i), Process)
                    End If
                Catch ex As Exception When Err.Number <> 5
                    WriteMon("Process", "Error " & Err.Number & ", " & ex.Message, "", 0, "HomeSeer", 0, True)
                Catch ex As Exception When Err.Number = 5
                End Try
            Next
        End If

        Try
            If Not ReturnString Then
                WriteMon("---------", "Dumping HOMESEER process MODULES.....", "", 0, "HomeSeer", 0, True)
            End If
            ' If no matching process was found, pSelf is Nothing. The exception here is swallowed,
            ' and the module section is skipped; the thread section behaves the same way.
            PModules = pSelf.Modules

            For Each PModule In PModules
                If InStr(PModule.FileName.ToUpper, "HSPI_") > 0 Then
                    If ReturnString Then
                        AllLines.Add(Format(Now, "hh:mm:ss:ffff") & vbTab & "PModule" & vbTab & PModule.ModuleName & ", " & PModule.ModuleMemorySize.ToString & ", " & PModule.FileName)
                    Else
                        WriteMon("PModule", PModule.ModuleName & ", " & PModule.ModuleMemorySize.ToString & ", " & PModule.FileName, "", 0, "HomeSeer", 0, True)
                    End If
                End If
            Next
        Catch ex As Exception
        End Try

        Try
            If Not ReturnString Then
                WriteMon("---------", "Dumping HOMESEER process UNMANAGED THREADS.....", "", 0, "HomeSeer", 0, True)
            End If
            If pSelf.Threads.Count > 0 Then
                For i = 0 To pSelf.Threads.Count - 1
                    pt = pSelf.Threads(i)
                    If pt Is Nothing Then Continue For

                    PS = "ID=" & pt.Id.ToString
                    PS = PS & ", PRI=" & pt.PriorityLevel.ToString
                    PS = PS & ", ProcTime TotalSec=" & pt.TotalProcessorTime.TotalSeconds.ToString
                    PS = PS & ", Started=" & pt.StartTime.ToString
                    PS = PS & ", State=" & pt.ThreadState.ToString
                    If ReturnString Then
                        AllLines.Add(Format(Now, "hh:mm:ss:ffff") & vbTab & "ProcThread" & vbTab & PS)
                    Else
                        WriteMon("ProcThread", PS, "", 0, "HomeSeer", 0, True)
                    End If

                    ' If Site is Nothing, reading its name throws and PS becomes "", so no Site
                    ' line is written.
                    Try
                        PS = pt.Site.Name
                    Catch ex As Exception
                        PS = ""
                    End Try

                    If PS.Trim.Length > 0 Then
                        If ReturnString Then
                            AllLines.Add(Format(Now, "hh:mm:ss:ffff") & vbTab & "ProcThread" & vbTab & "---- Site=" & PS)
                        Else
                            WriteMon("ProcThread", "---- Site=" & PS, "", 0, "HomeSeer", 0, True)
                        End If
                    End If


                    Try
                        ' Any failure while reading the thread's Container is swallowed, and only
                        ' the container lines are lost.
                        If pt.Container.Components.Count > 0 Then
                            For n = 0 To pt.Container.Components.Count - 1
                                Try
                                    PS = pt.Container.Components(n).Site.Name
                                Catch ex As Exception
                                    PS = ""
                                End Try

                                If PS.Trim.Length > 0 Then
                                    If ReturnString Then
                                        AllLines.Add(Format(Now, "hh:mm:ss:ffff") & vbTab & "ProcThread" & vbTab & "-------- Container " & n.ToString & ":=" & PS)
                                    Else
                                        WriteMon("ProcThread", "-------- Container " & n.ToString & ":=" & PS, "", 0, "HomeSeer", 0, True)
                                    End If
                                End If
                            Next
                        End If
                    Catch ex As Exception

                    End Try

                Next
            End If
        Catch ex As Exception
        End Try
        Try
            If Not ReturnString Then
                WriteMon("---------", "Dumping all managed threads (alive or recently finished).....", "", 0, "HomeSeer", 0, True)
            End If
            i = 0
            ' i is advanced before the entry is reported, so one failing entry does not stop the
            ' loop.
            Do While i < TCheck.Count
                Try
                    th = CType(TCheck.GetByIndex(i), Thread)
                Catch ex As Exception
                End Try
                i += 1
                Try
                    If Not th Is Nothing Then
                        PS = th.Name
                        If ReturnString Then
                            AllLines.Add(Format(Now, "hh:mm:ss:ffff") & vbTab & "Managed Thread" & vbTab & PS & ", MTID=" & th.ManagedThreadId.ToString & ", State=" & th.ThreadState.ToString)
                        Else
                            WriteMon("Managed Thread", PS & ", MTID=" & th.ManagedThreadId.ToString & ", State=" & th.ThreadState.ToString, "", 0, "HomeSeer", 0, True)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Loop


            If Not ReturnString Then
                WriteMon("---------", "Dumping all managed threads (no longer alive).....", "", 0, "HomeSeer", 0, True)
            End If

        Catch ex As Exception
            WriteMon("Error", "Reporting of all threads error " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        ' Callers that ask for text get the lines in the order they were produced.
        If ReturnString Then
            Return AllLines.ToArray
        Else
            Return Nothing
        End If
    End Function


End Module
