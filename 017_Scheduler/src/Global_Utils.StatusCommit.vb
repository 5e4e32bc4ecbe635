' Commits pending device value, string and invalid-flag changes into each device's cached fields
' and fans each commit out to the trigger queue, the change queue, webhooks, scripts and plugin
' links, while holding the DeviceListSync lock and raising CommitBusy for the pass. The other
' routines are standalone helpers: minutes since a device last changed, COM registration through
' regsvr32, which GetScriptingEngine falls back on when the script control cannot be created,
' speaker-client text encoding and the picker HTML built from it, relay command editing, drop-list
' value ranges, and small path, color, command-name and Windows-directory lookups. GetSysPath
' feeds RegisterActiveX and GetScriptingEngine.
Imports Scheduler.Classes
Imports Scheduler.Global_Vars
Imports Scheduler.Global_Vars2

Partial Friend Module Global_Utils

    ''' <summary>
    ''' Returns True when at least one device flagged with ChangedValueORString was committed in
    ''' this pass. Unflagged devices are still reconciled, so that values written directly into the
    ''' New fields reach the cached HS fields, but they raise no trigger, script or webhook.
    ''' </summary>
    Public Function CommitDeviceStatusNow() As Boolean
        Dim aReturn As Boolean 'see if there are changes committed
        Dim OLDvalue As Double, NEWvalue As Double
        Dim OLDString As String = ""
        Dim newString As String = ""

        Dim invalidValue, newInvalidValue As Boolean
        Dim de As DictionaryEntry
        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Dim args() As Object
        ' CommitBusy stays True for the whole pass and is cleared at the end, even after a logged
        ' or swallowed exception, because both catch blocks fall through to the reset.
        CommitBusy = True
        aReturn = False
        ReDim args(5)
        Try
            ' An empty list returns False at once without taking the lock.
            If DeviceListSync.Count <> 0 Then
                ' The lock is held for the entire walk, so other code that locks the same SyncRoot
                ' waits until every device has been committed.
                SyncLock DeviceListSync.SyncRoot
                    For Each de In DeviceListSync
                        dv = de.Value
                        If dv Is Nothing Then Continue For 'should not have an invalid object

                        Try

                            If dv.ChangedValueORString Then
                                'a device value changed since last update

                                NEWvalue = dv.NewDevValue 'new device value
                                ' The old values are read before the cached fields are overwritten
                                ' further down. The trigger event and every notification therefore
                                ' carry the values from before this commit.
                                OLDvalue = dv.HSdevValue  'cached OLD device value
                                newString = dv.NewDevString 'given for possible use as a value change or a string change
                                OLDString = dv.HSdevString
                                newInvalidValue = dv.NEW_InvalidValue
                                invalidValue = dv.InvalidValue

                                ' Nothing and "" are made equal here so that a string that merely
                                ' went from Nothing to empty does not count as a change in the
                                ' comparisons below.
                                If StringIsNullOrEmpty(OLDString) Then OLDString = ""
                                If StringIsNullOrEmpty(newString) Then newString = ""

                                ' Bit 8 of gDebug enables status-change debug output.
                                If (gDebug And 8) = 8 Then fDEBUG_STATUS_CHANGE("Status/Value change: " & DeviceName(dv, False) & " Invalid=" & dv.NEW_InvalidValue.ToString & ", Old value: " & OLDvalue.ToString & " New value: " & NEWvalue.ToString & " Old String: " & OLDString & " New String: " & newString)

                                'it DID happen
                                dv.HSdevValue = dv.NewDevValue
                                ' Normalizing first guarantees that HSdevString is never stored as
                                ' Nothing.
                                If StringIsNullOrEmpty(dv.NewDevString) Then dv.NewDevString = ""

                                dv.HSdevString = dv.NewDevString  'this is needed
                                dv.InvalidValue = dv.NEW_InvalidValue

                                ' The event is built from the snapshot locals rather than from dv,
                                ' because dv already holds only the new values at this point.
                                Dim ev As New clsEventTriggerEval_DEVICE
                                ev.dvRef = dv.HSRef
                                ev.New_Value = NEWvalue  'the new value we got here
                                ev.Old_Value = OLDvalue  'the old value we got here
                                ev.New_String = newString  'the new string we got here
                                ev.Old_String = OLDString  'the old string we got here
                                ev.Old_InvalidValue = invalidValue
                                ev.New_InvalidValue = newInvalidValue
                                ev.TimeVal = Now
                                ' A commit counts as a real change when the value, the string or
                                ' the invalid flag differs. For example, old 0/"" and new 0/""
                                ' with equal flags falls to the value-set branch below, but it
                                ' still gets a trigger evaluation.
                                If (OLDvalue <> NEWvalue) Or (OLDString <> newString) Or (invalidValue <> newInvalidValue) Then
                                    dv.HSLast_Change = Now
                                    functions.AddDeviceToChangeQueue(dv.HSRef)
                                End If
                                ' The trigger is queued on both branches, and only after the
                                ' change queue has been updated.
                                Trigger.TriggerEvalEnqueue(ev, False)
                                If (OLDvalue <> NEWvalue) Or (OLDString <> newString) Or (invalidValue <> newInvalidValue) Then
                                    'call status change for driver and webhooks, and value change if that actually happens
                                    dv.HSLast_Change = Now
                                    ' The callback script runs only when a status-change script is
                                    ' configured.
                                    If hsapplication.gStatusChangeCBScript IsNot Nothing Then SetValueStringChangeRunScript(dv, NEWvalue, OLDvalue)
                                    SendEventWebbHookStatusValueChange(dv.HSRef)
                                    ' A string-only or invalid-only change skips the value-change
                                    ' handlers and the plugin links and reaches only the webhook
                                    ' and, for strings, the string event.
                                    If OLDvalue <> NEWvalue Then
                                        SetValueChange(dv, NEWvalue, OLDvalue)
                                        If gPISC_Ref IsNot Nothing Then gPISC_Ref.MYHS_ReportDeviceChange(dv, NEWvalue, OLDvalue) ' Nothing where SC_main has not started (engine only)
                                        If gPISC_Ref IsNot Nothing AndAlso gPISC_Ref.alink IsNot Nothing Then gPISC_Ref.alink.DeviceChange(dv, NEWvalue, OLDvalue)
                                    End If
                                    If OLDString <> newString Then
                                        SetStringChangeEvent(dv, newString)
                                    End If
                                Else
                                    'set it
                                    SetValueSet(dv, NEWvalue, OLDvalue)
                                    ' With misc flag 4096 set, an unchanged set only calls
                                    ' SetValueSet. Without it, the device also gets a fresh
                                    ' last-change time, a change-queue entry and a webhook even
                                    ' though nothing differed.
                                    If dv.dvMISC_Check(CType(4096, HomeSeerAPI.Enums.dvMISC)) = False Then
                                        dv.HSLast_Change = Now
                                        functions.AddDeviceToChangeQueue(dv.HSRef)
                                        SendEventWebbHookStatusValueChange(dv.HSRef)
                                    End If
                                End If

                                aReturn = True
                                ' The flag is cleared last. If an exception occurs earlier for
                                ' this device, the flag stays set and the device is committed
                                ' again on the next call.
                                dv.ChangedValueORString = False
                            Else
                                ' changed makes sure the device goes into the change queue at most
                                ' once, however many of the value, string and invalid fields
                                ' differ.
                                Dim changed As Boolean = False 'make sure we record a changed value, etc.
                                'nothing here changed value/string no so still verify value/string in event of direct calls from plugins
                                If dv.NewDevValue <> dv.HSdevValue Then
                                    dv.HSdevValue = dv.NewDevValue
                                    functions.AddDeviceToChangeQueue(dv.HSRef)
                                    changed = True
                                End If
                                If StringIsNullOrEmpty(dv.NewDevString) = True Then dv.NewDevString = ""
                                If dv.NewDevString <> dv.HSdevString Then
                                    dv.HSdevString = dv.NewDevString
                                    If changed = False Then
                                        functions.AddDeviceToChangeQueue(dv.HSRef)
                                        changed = True
                                    End If
                                End If
                                If dv.NEW_InvalidValue <> dv.InvalidValue Then
                                    dv.InvalidValue = dv.NEW_InvalidValue
                                    If changed = False Then
                                        functions.AddDeviceToChangeQueue(dv.HSRef)
                                    End If
                                End If
                            End If

                        Catch ex As Exception
                            ' A failure on one device is logged and the loop moves on to the next
                            ' device.
                            WriteMon("Warning", "In CommitDeviceStatusNow-Inner Loop at line: " & ex.Message, "", 0, "HomeSeer", 0, True)
                        End Try
                    Next de
                End SyncLock
            End If
        Catch ex As Exception When Err.Number <> 5
            ' Exceptions whose VB error number is 5 are swallowed silently by the next clause; all
            ' others are logged.
            WriteMon("Warning", "In CommitDeviceStatusNow, error enumerating devices (" & Err.Number.ToString & ") :" & ex.Message, "", 0, "HomeSeer", 0, True)
        Catch ex As Exception When Err.Number = 5
        End Try
        CommitBusy = False
        Return aReturn
    End Function

    ''' <summary>
    ''' Linear search by HSRef that returns on the first match. A Nothing or empty list returns
    ''' False before dv is reset, so in those cases the caller's dv is left unchanged.
    ''' </summary>
    Public Function colDVMatch(ByVal dvRef As Integer, ByRef colDV As List(Of Scheduler.Classes.DeviceClass), ByRef dv As Scheduler.Classes.DeviceClass) As Boolean
        If colDV Is Nothing Then Return False
        If colDV.Count < 1 Then Return False
        Dim dvCol As Scheduler.Classes.DeviceClass = Nothing
        dv = Nothing
        Try
            For Each dvCol In colDV
                ' Nothing entries in the list are skipped.
                If dvCol Is Nothing = False Then
                    If dvCol.HSRef = dvRef Then
                        dv = dvCol
                        Return True
                    Else
                        Continue For
                    End If
                End If
            Next
        Catch ex As Exception
            'probably collection list changed as we were going through it, doesnt matter, go it soon enough
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Maps 0 to 3, exactly 100 to 2 and 1 through 99 to 4. Everything else gives 17, including
    ''' fractions outside that span such as 0.5 or 99.5, negatives and values above 100.
    ''' </summary>
    Public Function ConvertValueToStatus(ByVal Value As Double) As Integer
        Dim r As Integer
        Select Case Value
            Case 0
                r = 3
            Case 100
                r = 2
            Case 1 To 99
                r = 4
            Case Else
                r = 17
        End Select
        Return r
    End Function

    ''' <summary>
    ''' OLDValue is not used. Unlike the one-argument overload, 99 and 255 map to 2 and only 1
    ''' through 98 gives 4, so 98.5 gives 17.
    ''' </summary>
    Public Function ConvertValueToStatus(ByVal OLDValue As Double, ByVal NEWValue As Double) As Integer
        Dim r As Integer
        Select Case NEWValue
            Case 0
                r = 3
            Case 99, 100, 255
                'decided 99 should actually be 'on' for dimmer devices
                'If 100 or 255 the light is ON.
                r = 2
            Case 1 To 98
                r = 4
            Case Else
                r = 17
        End Select
        Return r
    End Function

    ''' <summary>
    ''' Whole minutes from the device's last change to TimeToUse, clamped at 0. Convert.ToInt32
    ''' rounds half to even, so 90 seconds (1.5) gives 2 and 150 seconds (2.5) gives 2. With no
    ''' device, or with an unset change time, the count runs from program start.
    ''' </summary>
    Public Function GetDeviceTimeSinceChange(ByRef dv As Scheduler.Classes.DeviceClass, ByVal TimeToUse As Date) As Integer
        Dim aVal As Integer
        If dv Is Nothing Then
            aVal = Convert.ToInt32(TimeToUse.Subtract(gProgStartTime).TotalMinutes)
            If aVal < 0 Then aVal = 0
            Return aVal
        Else
            Try
                ' Comparing a Date with Nothing tests for the default Date value, meaning the
                ' device has never recorded a change.
                If dv.HSLast_Change = Nothing Then
                    aVal = Convert.ToInt32(TimeToUse.Subtract(gProgStartTime).TotalMinutes)
                Else
                    aVal = Convert.ToInt32(TimeToUse.Subtract(dv.HSLast_Change).TotalMinutes)
                End If
            Catch ex As Exception
                ' A failed conversion counts as 0 minutes.
                aVal = 0
            End Try
            If aVal < 0 Then aVal = 0
            Return aVal
        End If
    End Function

    ''' <summary>
    ''' Same result as the device overload, but looks the device up by key first, e.g. ref 42
    ''' becomes "K42". A failed lookup falls back to program start.
    ''' </summary>
    Public Function GetDeviceTimeSinceChange(ByVal dvRef As Integer, ByVal TimeToUse As Date) As Integer
        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Dim aVal As Integer
        Try
            dv = DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then
            aVal = Convert.ToInt32(TimeToUse.Subtract(gProgStartTime).TotalMinutes)
            If aVal < 0 Then aVal = 0
            Return aVal
        Else
            Try
                If dv.HSLast_Change = Nothing Then
                    aVal = Convert.ToInt32(TimeToUse.Subtract(gProgStartTime).TotalMinutes)
                Else
                    aVal = Convert.ToInt32(TimeToUse.Subtract(dv.HSLast_Change).TotalMinutes)
                End If
            Catch ex As Exception
                aVal = 0
            End Try
            If aVal < 0 Then aVal = 0
            Return aVal
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the launched process returns 0. The other outcomes are coded 99 (file
    ''' not found), 999 (exception), and 9999 (unsupported extension, or an .exe while regsvr32 was
    ''' not found).
    ''' </summary>
    Public Function RegisterActiveX(ByVal fname As String, Optional ByVal unregister As Boolean = False) As Boolean

        Dim runRTN As Integer, Path As String = ""
        Dim fnameEX As String = ""

        ' regsvr32 is looked for in the system folder first, then in the program folder. If
        ' neither has it, Path stays empty and the launch is given an empty working folder.
        If System.IO.File.Exists(GetSysPath() & "\regsvr32.exe") Then
            Path = GetSysPath() & "\"
        ElseIf System.IO.File.Exists(gExePath & "\regsvr32.exe") Then
            Path = gExePath & "\"
        End If

        ' A name containing any slash is used as given; a bare name is resolved against the
        ' program folder.
        If InStr(fname, "\") > 0 Or InStr(fname, "/") > 0 Then
            fnameEX = fname
        Else
            fnameEX = gExePath & "\" & fname
        End If

        If System.IO.File.Exists(fnameEX) Then
            Try
                ' Without regsvr32 there is no COM registration: an .exe is not started to register it.
                If Path = "" AndAlso Right(LCase(fname), 4) = ".exe" Then runRTN = 9999 : Exit Try
                ' .ocx and .dll files go through regsvr32 silently with /u, while an .exe is run
                ' with its own /unregserver switch.
                If unregister Then
                    WriteMon("System", "Un-registering " & fname & " with Windows", "", 0, "HomeSeer", 0, True)
                    Select Case Right(LCase(fname), 4)
                        Case ".ocx", ".dll"
                            runRTN = LaunchApp("regsvr32.exe", "/s /u """ & fnameEX & """", Path, ProcessPriorityClass.Normal)
                        Case ".exe"
                            runRTN = LaunchApp("""" & fnameEX & """", "/unregserver", "", ProcessPriorityClass.Normal)
                        Case Else
                            runRTN = 9999
                            Exit Try
                    End Select
                Else
                    WriteMon("System", "Registering " & fname & " with Windows", "", 0, "HomeSeer", 0, True)
                    Select Case Right(LCase(fname), 4)
                        Case ".ocx", ".dll"
                            runRTN = LaunchApp("regsvr32.exe", "/s """ & fnameEX & """", Path, ProcessPriorityClass.Normal)
                        Case ".exe"
                            runRTN = LaunchApp("""" & fnameEX & """", "/regserver", "", ProcessPriorityClass.Normal)
                        Case Else
                            runRTN = 9999
                            Exit Try
                    End Select
                End If
                ' Waits two seconds before returning, even when the launch has already reported
                ' its result.
                Threading.Thread.Sleep(2000)
            Catch ex1 As Exception
                runRTN = 999
            End Try
        Else
            runRTN = 99
        End If

        If runRTN = 0 Then
            Return True
        Else
            ' Only registration failures are logged; a failed unregister returns False silently.
            If unregister = False Then WriteMon("Warning", "Unable to register " & fnameEX & " with Windows", "", 0, "HomeSeer", 0, True)
            Return False
        End If
    End Function

    ''' <summary>
    ''' One retry path: if creating the VBScript control fails, msscript.ocx is registered and
    ''' creation is tried once more. Nothing is returned when that also fails. name is used only in
    ''' the error message.
    ''' </summary>
    Public Function GetScriptingEngine(Optional ByVal name As String = "") As MSScriptControl.ScriptControl
        Try
            Return New MSScriptControl.ScriptControl() With {.Language = "vbscript"}
        Catch createEx As Exception
            Try
                RegisterActiveX(GetSysPath() & "\msscript.ocx", False)
                ' Taking the parent of the system directory gives the Windows folder, which is
                ' where the SysWOW64 copy of the control is looked for.
                Dim systemPath As String = System.IO.Path.GetDirectoryName(Environment.SystemDirectory)
                If System.IO.File.Exists(systemPath & "\sysWOW64\msscript.ocx") Then
                    RegisterActiveX(systemPath & "\sysWOW64\msscript.ocx", False)
                End If
                Return New MSScriptControl.ScriptControl() With {.Language = "vbscript"}
            Catch ex As Exception
                WriteMon("Error", "Running script '" & name & "', cannot access the scripting engine 'msscript.ocx', scripting will not function: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return Nothing
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Formats "host:instance" and writes back into the passed object: a missing or blank Host or
    ''' Instance becomes "*". Example: Host " pc1 " with Instance "" gives "pc1:*".
    ''' </summary>
    Friend Function SCString(ByVal SC As Scheduler.Classes.clsSpeakerClientInfo) As String
        If SC Is Nothing Then Return ""
        If SC.Host Is Nothing Then SC.Host = ""
        If String.IsNullOrEmpty(SC.Host.Trim) Then SC.Host = "*"
        If SC.Instance Is Nothing Then SC.Instance = ""
        If String.IsNullOrEmpty(SC.Instance.Trim) Then SC.Instance = "*"
        Return SC.Host.Trim & ":" & SC.Instance.Trim
    End Function

    ''' <summary>
    ''' Appends ":hst" when HSTouch is set, e.g. "pc1:*:hst". This is the form SCStringDecode reads
    ''' back.
    ''' </summary>
    Friend Function SCStringWithTouch(ByVal sc As Scheduler.Classes.clsSpeakerClientInfo) As String
        If sc Is Nothing Then Return ""
        Dim ss As String = ""
        ss = SCString(sc)
        If String.IsNullOrEmpty(ss) Then Return ""
        Return ss & IIf(sc.HSTouch, ":hst", "")
    End Function

    ''' <summary>
    ''' Parses the forms produced above. A string with no colon becomes host plus "*". Two parts
    ''' give host and instance, three parts set HSTouch when the third part is "hst" in any case,
    ''' and more than three parts return Nothing. "pc1:" yields an empty Instance rather than "*".
    ''' </summary>
    Friend Function SCStringDecode(ByVal sIN As String) As Scheduler.Classes.clsSpeakerClientInfo
        Dim rSC As Scheduler.Classes.clsSpeakerClientInfo = Nothing
        If sIN Is Nothing Then Return rSC
        If String.IsNullOrEmpty(sIN.Trim) Then Return rSC
        rSC = New Scheduler.Classes.clsSpeakerClientInfo
        If sIN.Contains(":") = False Then
            rSC.Host = sIN.Trim
            rSC.Instance = "*"
            rSC.HSTouch = False
            Return rSC
        Else
            Dim ss() As String = Split(sIN, ":")
            If ss Is Nothing Then Return Nothing
            If ss.Length = 1 Then
                rSC.Host = ss(0).Trim
                rSC.Instance = "*"
                rSC.HSTouch = False
                Return rSC
            ElseIf ss.Length = 2 Then
                rSC.Host = ss(0).Trim
                rSC.Instance = ss(1).Trim
                rSC.HSTouch = False
                Return rSC
            ElseIf ss.Length = 3 Then
                rSC.Host = ss(0).Trim
                rSC.Instance = ss(1).Trim
                If ss(2) Is Nothing Then ss(2) = ""
                rSC.HSTouch = IIf(ss(2).Trim.ToLower = "hst", True, False)
                Return rSC
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns a summary of up to three selected clients followed by the selector HTML, in which
    ''' the selected clients come first and every other known client is offered as unselected.
    ''' </summary>
    Friend Function GetSCList(ByVal sUnique As String, ByVal AddUnlisted As Boolean, ByVal SCList As List(Of Scheduler.Classes.clsSpeakerClientInfo)) As String
        Dim speakerlist As List(Of Scheduler.Classes.clsSpeakerClientInfo) = Nothing
        Dim rList As New List(Of Scheduler.Classes.clsSpeakerClientInfo)

        ' SpeakerPickerCount is shared process state.
        SpeakerPickerCount += 1
        ' SpeakerPickerCount grows on every call, so each picker built in this process gets a distinct
        ' element id.
        Dim aSel As New clsJQuery.jqSelector("SpeakerClients" & sUnique & "_XX" & SpeakerPickerCount.ToString, "Events", True)
        aSel.allowAddingMoreSelections = AddUnlisted
        aSel.dialogCaption = "Select or Add Speaker Clients"
        aSel.labelLeft = "Connected/Added Speaker Clients"
        aSel.labelRight = "Selected Speaker Clients"
        aSel.listSeperatorChar = "|"
        aSel.label = "Edit Speaker Client List"
        aSel.defaultDisplayUseButton = True
        Dim lv As System.Collections.SortedList = New SortedList
        Dim sv As String = ""
        Dim si As String = ""
        Dim s As String
        Dim cc As Integer
        Dim un As Boolean = False
        Dim sClients As String = ""
        Try
            'handle selected clients
            If (Not SCList Is Nothing) AndAlso SCList.Count > 0 Then
                ' Each listed client is added as selected. lv records the lowercase form with the
                ' touch suffix, so the same host and instance with a different touch flag count as
                ' distinct.
                For Each dc As Scheduler.Classes.clsSpeakerClientInfo In SCList
                    If dc Is Nothing Then Continue For
                    sv = SCString(dc)
                    si = SCStringWithTouch(dc)

                    aSel.AddItem(sv, si, True)
                    If lv.ContainsKey(si.ToLower) = False Then
                        If un = False Then
                            ' cc counts unique clients: numbers 0, 1 and 2 are written into the
                            ' summary, number 3 writes " ...(more)", and after that un stops all
                            ' further text.
                            If cc > 2 And un = False Then
                                'end it here
                                s = " ...(more)"
                                sClients &= s
                                un = True
                            Else
                                If String.IsNullOrEmpty(sClients) Then
                                    s = "Speaker Clients: " & Web_UI_Util.HTML_StartFont("#000080") & sv
                                Else
                                    s = ", " & sv
                                End If
                                sClients &= s
                            End If
                        End If
                        cc += 1
                        lv.Add(si.ToLower, si)
                    End If
                Next
            End If
            ' The font tag is closed only when the summary opened one.
            If Not String.IsNullOrEmpty(sClients) Then sClients &= "</font>"

            'GET THE UNSELECTED CLIENTS NOW
            speakerlist = GetSpeakerClientList()
            If Not (speakerlist Is Nothing) AndAlso speakerlist.Count > 0 Then
                For Each dc As Scheduler.Classes.clsSpeakerClientInfo In speakerlist
                    If dc Is Nothing Then Continue For
                    sv = SCString(dc)
                    si = SCStringWithTouch(dc)
                    ' Clients already in lv were added as selected above, so they are not offered
                    ' a second time.
                    If lv.ContainsKey(si.ToLower) = True Then
                        'there, skip it, already added
                    Else
                        aSel.AddItem(sv, si, False)
                    End If
                Next
            End If
            Return sClients & "&nbsp;&nbsp;" & aSel.Build
        Catch ex As Exception
            ' On failure the error text is returned in place of the HTML.
            Return "Exception creating speaker client list: " & ex.Message
        End Try
    End Function

    Function FormatRelayCommand(ByVal cmd As String) As String
        ' Builds "Unit a Point b C" from MidString positions 1, 2 and 3 with ":" as separator; the
        ' third part is upper-cased.
        FormatRelayCommand = "Unit " & MidString(cmd, 1, ":") & " Point " & MidString(cmd, 2, ":") & " " & UCase(MidString(cmd, 3, ":"))
    End Function

    ''' <summary>
    ''' Walks the ";" entries until MidString returns "". With remove set, entries already
    ''' containing "remove" are dropped. The entry at index is either dropped or, with mark set,
    ''' kept with on/off rewritten to "remove". The rest are rejoined with ";".
    ''' </summary>
    Function RemoveRelayCommand(ByVal cmd As String, ByVal index As Integer, Optional ByVal mark As Boolean = False, Optional ByVal remove As Boolean = False) As String
        Dim x As Integer, s As String = ""
        Dim SL As String = ""

        ' Errors skip the failing statement instead of aborting the walk.
        On Error Resume Next

        x = 1

        Do
            s = MidString(cmd, x, ";")

            If s = "" Then Exit Do

            If remove And InStr(1, s, "remove") Then
                'do not process it
            Else
                If x = index And mark Then
                    s = FindReplace(s, "on", "remove")
                    s = FindReplace(s, "off", "remove")
                End If

                If x <> index Or mark Then
                    If SL = "" Then SL = s Else SL = SL & ";" & s
                End If
            End If
            x += 1
        Loop

        RemoveRelayCommand = SL
    End Function

    ''' <summary>
    ''' Produces the option values for a range. A span over 500, or a zero divisor, switches to a
    ''' power-of-two step that keeps the count under 500. The first value and the value just before
    ''' passing the end are kept as is, and the values in between are rounded.
    ''' </summary>
    Friend Function DropListRangeCalculator(ByVal StartValue As Double, ByVal EndValue As Double, ByVal Divisor As Double) As Double()

        Dim OutValue As Double = 0 'new values
        Dim ii As Integer = 0 ' assume divisor is not 0
        Dim jj, t, e, g As Double
        Dim d As New List(Of Double)
        Dim reverse As Boolean = False
        Dim cc As Integer

        If StartValue = EndValue Then
            'one and only value
            d.Add(StartValue)
            Return d.ToArray

        ElseIf StartValue > EndValue Then
            'the range is in saw order (200 to 100), so y reverse this calculation a bit
            'everything gets reversed at the end!
            reverse = True
            ' With StartValue above EndValue the step is made negative below, so the list runs
            ' downward from StartValue; the bounds themselves are not swapped.
            e = StartValue
            g = EndValue
        Else
            e = StartValue
            g = EndValue
        End If

        'calculate the span of this
        If reverse Then
            'backward
            t = e - g
        Else
            'frontward
            t = g - e
        End If

        ' An infinite span returns an empty array.
        If t = Double.PositiveInfinity Then Return d.ToArray

        'calculate using positive values and reverse at end if required

        If Divisor = 0 Or t > 500 Then
            'calculate divsor
            OutValue = 0
            ii = 0
            ' Smallest power of two giving fewer than 500 steps. For example, a span of 1000 tries
            ' 1 (1000 steps), then 2 (500 steps, not fewer than 500), and settles on 4 (250
            ' steps).
            Do
                OutValue = 2 ^ ii
                ii += 1
                jj = t / OutValue
                If jj < 500 Then
                    Exit Do
                End If
            Loop
        Else
            OutValue = Divisor
        End If

        If reverse Then OutValue *= -1

        For t = e To g Step OutValue
            cc += 1
            ' At most 4000 entries are produced, whatever the step.
            If cc > 4000 Then Exit For
            ' Forward example with 0 to 10 and divisor 3: 0 is kept, 3 and 6 are rounded, and 9 is
            ' kept as is because 9+3 passes 10. 10 itself is never added.
            If t = e Then
                d.Add(t)
            ElseIf t + OutValue > g Then
                d.Add(t)
            Else
                d.Add(Convert.ToDouble(Convert.ToInt32(t)))
            End If
        Next

        Return d.ToArray
    End Function

    ''' <summary>
    ''' Returns the text after the last backslash. For "C:\a\b.txt" the loop leaves p at 6 and
    ''' returns "b.txt". A name without a backslash comes back whole, and a trailing backslash gives
    ''' "".
    ''' </summary>
    Function FindName(ByVal st As String) As String

        Dim i, p As Integer

        On Error Resume Next

        If st = "" Then
            Return ""
            Exit Function
        End If

        i = 1
        i = InStr(i, st, "\")

        If i = 0 Then
            FindName = st 'return the whole thing
            Exit Function
        End If

        i = 1
        Do
            i = InStr(i, st, "\")
            If i = 0 Then Exit Do
            i += 1
            p = i
        Loop

        FindName = Mid(st, p)

    End Function


    ''' <summary>
    ''' Swaps the low and high bytes and keeps the middle one, e.g. &amp;H112233 becomes
    ''' &amp;H332211. Bits above the lowest 24 are dropped.
    ''' </summary>
    Public Function SwapColor(ByVal color As Integer) As Integer
        Dim rgb As Integer
        rgb = (color And 65280) Or ((color And 16711680) / 65536) Or ((color And 255) * 65536)
        Return (rgb)
    End Function

    ''' <summary>
    ''' Reverse lookup of Device_Command_String, trimmed and case-insensitive; "nocmd" is accepted
    ''' as "No Cmd", and -1 means no match. "Any Command" belongs to two members, and the one
    ''' returned is whichever comes first in Enum.GetValues order, which sorts by underlying value.
    ''' </summary>
    Public Function Device_Commmand_Code(ByVal Cmd As String) As Integer
        'handle coming in event command for Homeseer detecting returning the value for that command
        If StringIsNullOrEmpty(Cmd) = True Then Return -1
        If Cmd.Trim.ToLower = "nocmd" Then Cmd = "No Cmd"

        For Each en As DEVICE_COMMAND In [Enum].GetValues(GetType(DEVICE_COMMAND))
            If Device_Command_String(en).Trim.ToLower = Cmd.Trim.ToLower Then Return Convert.ToInt32(en)
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Members not listed here give "".
    ''' </summary>
    Public Function Device_Command_String(ByVal dc As DEVICE_COMMAND) As String
        Select Case dc
            Case DEVICE_COMMAND.Any_Cmd
                Return "Any Command"
            Case DEVICE_COMMAND.No_Cmd
                Return "No Cmd"
            Case DEVICE_COMMAND.Set_Any
                Return "Any Command"
            Case DEVICE_COMMAND.Set_Off
                Return "Status Off"
            Case DEVICE_COMMAND.Set_On
                Return "Status On"
            Case DEVICE_COMMAND.UDim
                Return "Dim"
            Case DEVICE_COMMAND.UOff
                Return "Off"
            Case DEVICE_COMMAND.UOn
                Return "On"
            Case DEVICE_COMMAND.Value_Decrement
                Return "Value Decrement"
            Case DEVICE_COMMAND.Value_Increment
                Return "Value Increment"
            Case DEVICE_COMMAND.Value_Set
                Return "Value Set"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' A Nothing data array fails at Length, and the failure is logged rather than thrown.
    ''' </summary>
    Public Sub SaveToFileBinary(ByVal fname As String, ByRef data() As Byte)
        'this will save binary data in general to disk. 
        Try
            ' Create truncates an existing file, so no bytes from a longer earlier file
            ' remain.
            Dim fs As System.IO.FileStream = System.IO.File.Create(FixPath(fname))

            Call fs.Write(data, 0, data.Length)

            fs.Close()
        Catch ex As Exception
            WriteMon("Error", "Error in SaveToFileBinary: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

    ''' <summary>
    ''' GetWindowsDirectory fills a 260-character buffer of null characters and returns 0 on
    ''' failure. The path is the text before the first null character, and failure gives "".
    ''' </summary>
    Public Function GetWinPath() As String
        Dim s As String = ""
        Dim i As Integer

        On Error Resume Next

        'can also use getwindowsdirectory but that returns the main windows folder
        s = StrDup(260, Chr(0))
        i = GetWindowsDirectory(s, 260)

        If i Then
            GetWinPath = Left$(s, InStr(s, Chr(0)) - 1)
        Else
            GetWinPath = ""
        End If

    End Function

    ''' <summary>
    ''' Same buffer handling as GetWinPath, but with the system directory. RegisterActiveX and
    ''' GetScriptingEngine look for regsvr32 and msscript.ocx here.
    ''' </summary>
    Public Function GetSysPath() As String
        Dim s As String = ""
        Dim i As Integer

        On Error Resume Next

        'winnt sometimes has override C:\WINNT\System32
        'Win9x always has C:\WINDOWS\System

        s = StrDup(260, Chr(0))
        i = GetSystemDirectory(s, 260)

        If i Then
            GetSysPath = Left$(s, InStr(s, Chr(0)) - 1)
        Else
            GetSysPath = ""
        End If
    End Function

    ''' <summary>
    ''' Windows folder with "\fonts" appended; on failure "" is returned without the suffix.
    ''' </summary>
    Public Function GetWinFont() As String
        Dim s As String = ""
        Dim i As Integer

        On Error Resume Next

        'winnt sometimes has override C:\WINNT\System32
        'Win9x always has C:\WINDOWS\System

        s = StrDup(260, Chr(0))
        i = GetWindowsDirectory(s, 260)

        If i Then
            GetWinFont = Left$(s, InStr(s, Chr(0)) - 1) & "\fonts"
        Else
            GetWinFont = ""
        End If
    End Function

End Module
