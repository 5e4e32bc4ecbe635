' Reads and writes device values, status strings and invalid flags, finds the control entry that
' matches a value, label or use, and loads energy records at startup. Setters either write the
' live fields directly or stage into NewDevValue, NEW_InvalidValue or NewDevString and raise
' ChangedValueORString, followed by CommitDeviceStatusNow when an event is wanted;
' ChangeDeviceStatus_NoTrigger copies the staged value and string across without it. Devices are
' found in the shared DeviceListSync under keys of "K" plus the reference, the same key form
' EnergyList uses. Control matching scans the list from CAPICode.CAPIGetAllControls, testing
' ranges and then exact values or labels.
Option Explicit On
Option Strict On
Imports System.Data.SQLite
Imports System.IO
Imports System.Text
Imports System.Linq
Imports System.Collections.Generic
Imports HomeSeerAPI

Partial Module Global_Utils

    ''' <summary>
    ''' With trigger_event set, the value is only staged in NewDevValue and flagged as changed, so
    ''' HSdevValue keeps the old value until CommitDeviceStatusNow runs at the end; without it both
    ''' fields are written at once and nothing is committed. A null device is ignored, and any
    ''' exception inside the Try is swallowed.
    ''' </summary>
    Public Sub SetDevValue(ByRef dv As Classes.DeviceClass, Value As Double, trigger_event As Boolean)
        If dv Is Nothing Then Exit Sub
        Try
            If trigger_event Then
                dv.NewDevValue = Value
                dv.ChangedValueORString = True
            Else
                dv.NewDevValue = Value
                dv.HSdevValue = Value
            End If


            ' A non-zero linked reference means the same value is also sent to that device as a
            ' control command, but no command is queued when the linked device already holds that
            ' value.
            If dv.HSLinkedDevice <> 0 Then 'we need to pass a command to this device as well
                Dim dvo As Classes.DeviceClass = GetDeviceByRef(dv.HSLinkedDevice)
                If dvo IsNot Nothing Then
                    If dvo.HSdevValue = Value Then
                    Else
                        ' GetCCByValue prefers a ranged control that contains Value, then an
                        ' exact-value control; if neither exists the linked device is left
                        ' untouched.
                        Dim cc = GetCCByValue(dvo, Value)
                        If cc IsNot Nothing Then
                            Dim q As New List(Of HomeSeerAPI.CAPI.CAPIControl)
                            q.Add(cc)
                            ' The control goes into a one-item list on ExecQ, and AREV_EXEC_EV is
                            ' set only after the enqueue, so anything woken by that event finds
                            ' the item already queued.
                            ExecQ.Enqueue(q)
                            AREV_EXEC_EV.Set()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        ' The commit sits outside the Try, so it still runs when the linked-device handling
        ' throws.
        If trigger_event Then
            CommitDeviceStatusNow()
        End If
    End Sub

    ''' <summary>
    ''' Makes two passes over the device's controls: first any control whose Range strictly encloses
    ''' value (Between excludes the endpoints), then any control whose ControlValue equals value, so
    ''' a ranged match wins even when an exact-value control comes earlier in the list. Example:
    ''' with a range control 0..99 and a control valued 0, value 50 returns the ranged control,
    ''' while value 0 falls outside the range and the second pass returns the 0 control. A null
    ''' device, a missing or empty list, or any exception gives Nothing.
    ''' </summary>
    Public Function GetCCByValue(dv As Classes.DeviceClass, value As Double) As CAPI.CAPIControl
        Try
            If dv Is Nothing Then Return Nothing
            Dim clist As List(Of CAPI.CAPIControl) = Nothing
            clist = CAPICode.CAPIGetAllControls(dv, False)
            If clist Is Nothing Then Return Nothing
            If clist.Count < 1 Then Return Nothing
            For Each c In clist
                'Check if this is a ranged control first:
                If c.Range IsNot Nothing Then
                    If Between(value, c.Range.RangeStart, c.Range.RangeEnd) Then
                        Return c
                    End If
                End If
            Next
            For Each c In clist
                If c.ControlValue = value Then Return c
            Next
            Return Nothing
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' A Ref below 1 is ignored, and a lookup or cast failure on the key "K" &amp; Ref leaves
    ''' nothing to update. With trigger_event the flag is staged in NEW_InvalidValue and committed
    ''' at the end; otherwise InvalidValue is set directly and no commit happens.
    ''' </summary>
    Public Sub SetDevInvalid(Ref As Integer, Invalid As Boolean, trigger_event As Boolean)
        If Ref < 1 Then Exit Sub
        Dim dv As Classes.DeviceClass = Nothing
        Try
            dv = DirectCast(DeviceListSync(("K" & Ref.ToString)), Classes.DeviceClass)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Exit Sub
        Try
            If trigger_event Then
                dv.NEW_InvalidValue = Invalid
                dv.ChangedValueORString = True
            Else
                dv.NEW_InvalidValue = Invalid
                dv.InvalidValue = Invalid
            End If
        Catch ex As Exception

        End Try
        If trigger_event Then
            CommitDeviceStatusNow()
        End If
    End Sub
    ''' <summary>
    ''' Works like the reference-number overload but on an already resolved device, with no lookup
    ''' step.
    ''' </summary>
    Public Sub SetDevInvalid(ByRef dv As Classes.DeviceClass, Invalid As Boolean, trigger_event As Boolean)
        If dv Is Nothing Then Exit Sub
        Try
            If trigger_event Then
                dv.NEW_InvalidValue = Invalid
                dv.ChangedValueORString = True
            Else
                dv.NEW_InvalidValue = Invalid
                dv.InvalidValue = Invalid
            End If
        Catch ex As Exception

        End Try
        If trigger_event Then
            CommitDeviceStatusNow()
        End If
    End Sub
    ''' <summary>
    ''' Returns only the stored status string, never falling back to value-status text; a null
    ''' device or a null or empty string yields "". Under On Error Resume Next a failing property
    ''' read is skipped and the empty default is used.
    ''' </summary>
    Public Function GetDeviceStringPure(ByRef dv As Classes.DeviceClass) As String
        On Error Resume Next
        If dv Is Nothing Then Return ""
        Dim sVal As String = ""
        sVal = dv.HSdevString

        If StringIsNullOrEmpty(sVal) Then Return ""
        Return sVal
    End Function

    ''' <summary>
    ''' When HSdevString is empty, the text is built from the device's value-status pairs using the
    ''' current value, scale text and additional display data; with no status pairs it returns "".
    ''' Under On Error Resume Next a failure while building leaves Sval as it was.
    ''' </summary>
    Public Function GetDeviceString(ByRef dv As Classes.DeviceClass) As String
        Dim Sval As String = ""
        On Error Resume Next
        If dv Is Nothing Then Return ""
        Sval = dv.HSdevString
        If StringIsNullOrEmpty(Sval) Then
            If dv.VSPairs.CountStatus < 1 Then Return ""
            Sval = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
        End If
        Return Sval
    End Function
    ''' <summary>
    ''' Stages str as NewDevString and, when it matches one of the device's status pairs, also
    ''' stages the matching value through UpdateValueMarkChange. A null str becomes "".
    ''' HSLast_Change is stamped only when change is True and the text really differs from the
    ''' current HSdevString.
    ''' </summary>
    Public Sub SetDevString(ByRef dv As Classes.DeviceClass, str As String, change As Boolean)
        If dv Is Nothing Then Exit Sub
        If StringIsNullOrEmpty(str) Then str = ""
        Dim matched As Boolean
        Dim Sval As String = ""
        ' From here a failing statement is skipped and execution continues, so a fault in the
        ' status-pair match still lets NewDevString be stored and the flag set.
        On Error Resume Next
        Sval = dv.HSdevString
        If StringIsNullOrEmpty(Sval) Then Sval = ""
        If change And Sval <> str Then dv.HSLast_Change = Now
        matched = False
        Dim ResultVal As Double
        If dv.VSPairs.CountStatus > 0 Then
            If dv.VSPairs.MatchString(str, ResultVal, dv.HSScaleText, dv.HSAdditionalDisplayData) Then
                ' The value is marked changed only when it is non-zero; a matched value of 0 goes
                ' straight into HSdevValue instead. Example: a string matching the pair for 0 sets
                ' HSdevValue to 0 without a flag from this call, while one matching 100 stages 100
                ' and raises ChangedValueORString.
                UpdateValueMarkChange(dv, ResultVal, (ResultVal <> 0))
                matched = True
            End If
        End If
        dv.NewDevString = str
        ' The flag is raised when no pair matched or the text differs, so a matching string equal
        ' to the current text does not set it here.
        If (Not matched) Or (Sval <> str) Then dv.ChangedValueORString = True
    End Sub
    ''' <summary>
    ''' Does nothing for devices where DeviceIsIO is true or HSInterface is non-empty, so only
    ''' devices without an interface are updated. MarkChanged True stages the value and raises the
    ''' change flag; False writes HSdevValue immediately and leaves the flag alone.
    ''' </summary>
    Public Sub UpdateValueMarkChange(ByRef dvIN As Classes.DeviceClass, Value As Double, Optional ByVal MarkChanged As Boolean = True)
        If dvIN Is Nothing Then Exit Sub
        If DeviceIsIO(dvIN) Then Exit Sub
        If StringIsNullOrEmpty(dvIN.HSInterface) Then
            dvIN.NewDevValue = Value
            If MarkChanged Then
                dvIN.ChangedValueORString = True
            Else
                dvIN.HSdevValue = Value
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the last-change time through its ToString, or "Unknown" for a reference below 1, a
    ''' lookup or cast failure, a missing device, or a time equal to its default value.
    ''' </summary>
    Public Function TimeLastChange(dvRef As Integer) As String
        If dvRef < 1 Then Return "Unknown"
        Dim dvx As Classes.DeviceClass = Nothing
        Try
            dvx = DirectCast(DeviceListSync(("K" & dvRef.ToString)), Classes.DeviceClass)
        Catch ex As Exception
            dvx = Nothing
        End Try
        If dvx Is Nothing Then Return "Unknown"
        If dvx.HSLast_Change = Nothing Then Return "Unknown"
        Return dvx.HSLast_Change.ToString
    End Function
    ''' <summary>
    ''' Same result as the reference overload, for an already resolved device.
    ''' </summary>
    Public Function TimeLastChange(ByRef dv As Classes.DeviceClass) As String
        If dv Is Nothing Then Return "Unknown"
        If (dv.HSLast_Change = Nothing) Then Return "Unknown"
        Return dv.HSLast_Change.ToString
    End Function
    ''' <summary>
    ''' Builds the key as "K" plus the reference, so ref 42 looks up "K42"; any exception, including
    ''' a failed cast, returns Nothing.
    ''' </summary>
    Public Function GetDeviceByRef(ByVal ref As Integer) As Classes.DeviceClass
        Dim dv As Classes.DeviceClass = Nothing
        Try
            dv = DirectCast(DeviceListSync(("K" & ref.ToString)), Classes.DeviceClass)
        Catch ex As Exception
            dv = Nothing
        End Try
        Return dv
    End Function
    ''' <summary>
    ''' Returns the first control, in list order, whose range includes Value at both ends or whose
    ''' numeric ControlValue equals Value. A matched ranged control is changed in place:
    ''' ControlValue becomes Value and Label is rebuilt from the range prefix and suffix, so prefix
    ''' "Dim " and suffix "%" with Value 40 give "Dim 40%". Ranges and exact values are tested in
    ''' one pass, unlike GetCCByValue, so whichever comes first wins.
    ''' </summary>
    Public Function GetDeviceCAPIControlMatch(ByRef dv As Classes.DeviceClass, Value As Double) As CAPI.CAPIControl
        If (dv Is Nothing) Then Return Nothing
        Dim clist As List(Of CAPI.CAPIControl)
        clist = CAPICode.CAPIGetAllControls(dv, True)
        If (clist Is Nothing) Then Return Nothing
        If (clist.Count < 1) Then Return Nothing
        Dim r As Double
        Dim c2 As CAPI.CAPIControl = Nothing
        Dim c As CAPI.CAPIControl = Nothing
        For Each c In clist
            If c IsNot Nothing Then
                If Not (c.Range Is Nothing) Then
                    ' This test needs RangeStart not above RangeEnd; for a range 0..100, both 0
                    ' and 100 match here although Between would reject them.
                    If (Value >= c.Range.RangeStart And Value <= c.Range.RangeEnd) Then
                        c.ControlValue = Value
                        c.Label = c.Range.RangeStatusPrefix & Value & c.Range.RangeStatusSuffix
                        c2 = c : Exit For
                    End If
                Else
                    ' Non-ranged controls are compared after converting ControlValue to Double; a
                    ' conversion failure just moves on to the next control.
                    If IsNumeric(c.ControlValue) Then
                        Try
                            r = Convert.ToDouble(c.ControlValue)
                            If r = Value Then c2 = c : Exit For
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If
        Next
        Return c2
    End Function

    ''' <summary>
    ''' Finds a control by trimmed, case-insensitive label. Each non-empty extra label is appended
    ''' with a space and searched again, and a later hit replaces an earlier one, so the longest
    ''' combination that matches wins. Example: Label "Set" with Label2 "Cool" searches "set" and
    ''' then "set cool"; if both exist the "Set Cool" control is returned, and if only "Set" exists
    ''' that one is kept. An empty Label returns Nothing whatever the other labels are.
    ''' </summary>
    Public Function GetDeviceCAPIControlMatch(ByRef dv As Classes.DeviceClass, Label As String, Optional Label2 As String = "", Optional Label3 As String = "", Optional Label4 As String = "") As CAPI.CAPIControl
        Dim c2 As CAPI.CAPIControl = Nothing
        If dv Is Nothing Then Return Nothing
        If StringIsNullOrEmpty(Label) Then Return Nothing
        Dim clist As List(Of CAPI.CAPIControl)
        clist = CAPICode.CAPIGetAllControls(dv, False)
        If (clist Is Nothing) Then Return Nothing
        If (clist.Count < 1) Then Return Nothing
        For Each c In clist
            If c IsNot Nothing Then
                If Not StringIsNullOrEmpty(c.Label) Then
                    If (c.Label.Trim.ToLower = Label.Trim.ToLower) Then
                        c2 = c
                        Exit For
                    End If
                End If
            End If
        Next
        ' Label grows cumulatively, so Label3 is joined onto whatever Label2 already added, and an
        ' empty Label2 means Label3 is joined directly to Label.
        If Label2 <> "" Then
            Label = Label & " " & Label2
            For Each c In clist
                If c IsNot Nothing Then
                    If Not StringIsNullOrEmpty(c.Label) Then
                        If (c.Label.Trim.ToLower = Label.Trim.ToLower) Then
                            c2 = c
                            Exit For
                        End If
                    End If
                End If
            Next
        End If
        If Label3 <> "" Then
            Label = Label & " " & Label3
            For Each c In clist
                If c IsNot Nothing Then
                    If Not StringIsNullOrEmpty(c.Label) Then
                        If (c.Label.Trim.ToLower = Label.Trim.ToLower) Then
                            c2 = c
                            Exit For
                        End If
                    End If
                End If
            Next
        End If
        If Label4 <> "" Then
            Label = Label & " " & Label4
            For Each c In clist
                If c IsNot Nothing Then
                    If Not StringIsNullOrEmpty(c.Label) Then
                        If (c.Label.Trim.ToLower = Label.Trim.ToLower) Then
                            c2 = c
                            Exit For
                        End If
                    End If
                End If
            Next
        End If
        Return c2
    End Function


    ''' <summary>
    ''' Searches by control use first and returns the first control whose ControlUse equals useType;
    ''' that pass is skipped when useType is the enum's zero value. Only then does it compare
    ''' trimmed, lower-cased labels against alternateLabel, and it returns Nothing when neither pass
    ''' finds a match.
    ''' </summary>
    Public Function GetDeviceCAPIControlMatchByUse(ByRef dv As Classes.DeviceClass, useType As HomeSeerAPI.ePairControlUse, alternateLabel As String) As HomeSeerAPI.CAPI.CAPIControl
        If (dv Is Nothing) Then Return Nothing
        Dim clist As List(Of CAPI.CAPIControl)
        clist = CAPICode.CAPIGetAllControls(dv, False)
        If (clist Is Nothing) Then Return Nothing
        If (clist.Count < 1) Then Return Nothing
        If useType <> Nothing Then
            For Each c In clist
                If c IsNot Nothing Then
                    If c.ControlUse = useType Then Return c
                End If
            Next
        End If
        ' A null or empty alternateLabel skips the label pass entirely.
        If (Not alternateLabel Is Nothing) And (alternateLabel <> "") Then
            For Each c In clist
                If c IsNot Nothing Then
                    If Not StringIsNullOrEmpty(c.Label) AndAlso (c.Label.Trim.ToLower = alternateLabel.Trim.ToLower) Then Return c
                End If
            Next
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the first control that is either a dim-use control with exactly this value or a
    ''' ranged control whose bounds strictly enclose it. If none matches, it falls back to
    ''' GetDeviceCAPIControlMatch, whose inclusive test still catches a value on a range endpoint
    ''' and rewrites that control's label. Example: with a range 1..99, value 99 fails Between here
    ''' but is returned by the fallback.
    ''' </summary>
    Public Function GetDeviceCAPIControlDimMatch(ByRef dv As Classes.DeviceClass, value As Double) As CAPI.CAPIControl
        If (dv Is Nothing) Then Return Nothing
        Dim clist As List(Of CAPI.CAPIControl)
        clist = CAPICode.CAPIGetAllControls(dv, False)
        If (clist Is Nothing) Then Return Nothing
        If (clist.Count < 1) Then Return Nothing
        For Each c In clist
            If c IsNot Nothing Then
                If c.ControlUse = HomeSeerAPI.ePairControlUse._Dim And c.ControlValue = value Then Return c
                If c.Range IsNot Nothing Then
                    If Between(value, c.Range.RangeStart, c.Range.RangeEnd) Then Return c
                End If
            End If
        Next
        Dim ccx As CAPI.CAPIControl = GetDeviceCAPIControlMatch(dv, value)
        If ccx IsNot Nothing Then Return ccx
        Return Nothing
    End Function
    ''' <summary>
    ''' True only when value lies strictly between the two bounds, given in either order; equal to a
    ''' bound is False. Examples: Between(5, 0, 10) and Between(5, 10, 0) are True, while
    ''' Between(10, 0, 10) and Between(5, 5, 5) are False.
    ''' </summary>
    Public Function Between(value As Double, comparer1 As Double, comparer2 As Double) As Boolean
        Dim tf As Boolean = False
        If value > comparer1 And value < comparer2 Then
            tf = True
        Else
            If value > comparer2 And value < comparer1 Then tf = True
        End If
        Return tf
    End Function

    ''' <summary>
    ''' Stops when energy is disabled or the size setting is 0, builds EnergyList once, opens or
    ''' creates the energy database under the Data\Energy folder of the executable path and applies
    ''' schema updates, optionally migrates an old database, and then loads each device's energy
    ''' record into EnergyList. Each stage logs through WriteMon, and a failure while setting up
    ''' storage or the database ends the routine.
    ''' </summary>
    Friend Sub StartUp_StartEnergy_Real()
        If Not gEnableEnergy Then
            Exit Sub
        End If
        If gEnergySizeMB = 0 Then
            WriteMon("Info", "The energy database has been disabled by user setting - no energy logging will take place.", "", 0, "HomeSeer", 0, True)
            Exit Sub
        End If
        Try
            ' EnergyList wraps EnergyList_Sync through SortedList.Synchronized, which serializes
            ' single calls on the wrapper. It is built only when absent, so a repeated call keeps
            ' the existing records.
            If EnergyList Is Nothing Then
                EnergyList_Sync = New SortedList
                EnergyList = SortedList.Synchronized(EnergyList_Sync)
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception initializing Energy data storage: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Exit Sub
        End Try

        Dim bOldEnergyExist As Boolean = False
        Dim sEnergyDB As String = FixPath(gExePath & "\Data\Energy\Energy.hsd")
        Dim OLDPath As String = ""
        Try
            ' The database object is created once and reused; SetDB points it at the file before
            ' the existence and malformed checks.
            If HSDBEnergy Is Nothing Then HSDBEnergy = New AlvoTra.EnergyDatabase
            If Not Directory.Exists(FixPath(gExePath & "\Data\Energy")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Data\Energy"))
            End If
            HSDBEnergy.SetDB(sEnergyDB)

            ' A missing file or one reported as malformed is recreated; a failed creation is only
            ' logged, and the schema update below still runs.
            If (Not (FileExists(sEnergyDB))) Or HSDBEnergy.DB_Is_Malformed Then
                'Database with that name not found or unusable. Create it.
                If HSDBEnergy.CreateEnergyDB(sEnergyDB) = True Then
                    WriteMon("Energy", "The Energy database was successfully created.", "", 0, "HomeSeer", 0, True)
                Else
                    WriteMon("Energy", "Error, the Energy database was not created.", "#FF0000", 0, "StartUp_StartEnergy", 0, True)
                End If
            End If

            Try
                'update/configure the energy database, as needed
                Dim updateStatus As String = HSDBEnergy.AlterEnergyDB
                If updateStatus.Contains("|Altered|") Then WriteMon("Energy", "The Energy database was successfully updated: Energy table was altered.", "", 0, "HomeSeer", 0, True)
                If updateStatus.Contains("|Control Altered|") Then WriteMon("Energy", "The Energy database was successfully updated: Control table was altered.", "", 0, "HomeSeer", 0, True)
                If updateStatus.Contains("|Added Rates|") Then WriteMon("Energy", "The Energy database was successfully updated: Rate table was added.", "", 0, "HomeSeer", 0, True)
                If updateStatus.Contains("|Added Graphs|") Then WriteMon("Energy", "The Energy database was successfully updated: Graphs table was added.", "", 0, "HomeSeer", 0, True)
                If updateStatus.Contains("|Added GraphData|") Then WriteMon("Energy", "The Energy database was successfully updated: GraphData table was added.", "", 0, "HomeSeer", 0, True)
                If updateStatus.Contains("|Added LinkedGraphs|") Then WriteMon("Energy", "The Energy database was successfully updated: LinkedGraphs table was added.", "", 0, "HomeSeer", 0, True)
                If updateStatus.Contains("|Error|") Then WriteMon("Energy", "An error occurred updating the Energy database: A table was not added/updated.", "", 0, "HomeSeer", 0, True)

            Catch ex As Exception
                WriteMon("Energy", "Error, the Energy database was not updated:" & ex.Message, "#FF0000", 0, "StartUp_StartEnergy", 0, True)
            End Try

        Catch ex As Exception
            WriteMon("Error", "Exception initializing Energy database service: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Exit Sub
        End Try

        ' Runs only when bOldEnergyExist is set and OLDPath names an existing file. Every Energy
        ' record is copied into the new database, stopping at the first AddUpdateEnergy failure,
        ' and only if all succeed are the detail records copied in a single AddDataRecords call.
        If (bOldEnergyExist) Then
            'Added a part to convert the older energy database to the new one.
            If (Not String.IsNullOrEmpty(OLDPath.Trim)) Then
                If FileExists(OLDPath) Then
                    Try
                        WriteMon("Energy DB Warning", "Data from the old energy database (" & OLDPath & ") is being converted and added to the new energy database (" & sEnergyDB & "). Please wait...", "", 0, "HomeSeer", 0, True)
                        Dim DBEnergyOLD As New AlvoTra.EnergyDatabase
                        DBEnergyOLD.SetDB(OLDPath)
                        Dim AllEnergyInDB As List(Of EnergyMod.Energy)
                        Dim AllEnergyDataInDB As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
                        Dim sucessOLD As Boolean = True
                        AllEnergyInDB = DBEnergyOLD.GetAllEnergy()
                        If AllEnergyInDB IsNot Nothing Then
                            If AllEnergyInDB.Count > 0 Then
                                Try
                                    sucessOLD = True
                                    For Each eng As EnergyMod.Energy In AllEnergyInDB
                                        If eng IsNot Nothing Then
                                            If HSDBEnergy.AddUpdateEnergy(eng) = False Then
                                                sucessOLD = False
                                                Exit For
                                            End If
                                        End If
                                    Next
                                Catch ex As Exception
                                    sucessOLD = False
                                End Try
                                If (sucessOLD) Then
                                    'There are records to transfer.
                                    Try
                                        AllEnergyDataInDB = DBEnergyOLD.GetAllEnergyData
                                        If AllEnergyDataInDB IsNot Nothing Then
                                            If AllEnergyDataInDB.Count > 0 Then
                                                Try
                                                    If HSDBEnergy.AddDataRecords(AllEnergyDataInDB) = True Then
                                                    Else
                                                        sucessOLD = False
                                                    End If
                                                Catch ex As Exception
                                                    sucessOLD = False
                                                End Try
                                                If (sucessOLD = False) Then
                                                    WriteMon("Energy DB Error", "Failed saving energy detail data from the old database into the new database!", "", 0, "HomeSeer", 0, True)
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception
                                        sucessOLD = False
                                    End Try
                                    If (sucessOLD = False) Then
                                        WriteMon("Energy DB Error", "Failed to retrieve old energy data detail from the old database.  It has NOT been moved to the new database.", "", 0, "HomeSeer", 0, True)
                                    End If
                                End If
                            End If
                        End If
                        ' sucessOLD starts True and stays True when the old database has no Energy
                        ' records, so this warning follows any failed step, including detail-data
                        ' failures already logged above.
                        If (sucessOLD = False) Then
                            WriteMon("Energy DB Warning", "Failed to get old energy records from the old database - it may have been empty.", "", 0, "HomeSeer", 0, True)
                        End If
                    Catch ex As Exception
                        WriteMon("Energy DB Error", "Exception processing old energy database for conversion to the new one. Old=" & OLDPath & ", Exception=" & ex.Message, "", 0, "HomeSeer", 0, True)
                    End Try
                End If
            End If
        End If

        ' Loads per-device energy while holding DeviceListSync.SyncRoot, so other code locking it
        ' cannot change the list during the index loop. A record is added under "K" plus its dvRef
        ' only when that key is absent and dvRef equals the device's reference; a lookup exception
        ' just skips the device.
        Try
            Dim dv As Classes.DeviceClass = Nothing
            Dim Energy As EnergyMod.Energy = Nothing
            If (HSDBEnergy Is Nothing) Then Return
            If (DeviceListSync Is Nothing) Then Return
            If (DeviceListSync.Count < 1) Then Return
            SyncLock DeviceListSync.SyncRoot
                For i = 0 To DeviceListSync.Count - 1
                    dv = DirectCast(DeviceListSync.GetByIndex(i), Classes.DeviceClass)
                    If dv IsNot Nothing Then
                        Try
                            Energy = HSDBEnergy.GetEnergy_Ref(dv.HSRef)
                        Catch ex As Exception
                            Energy = Nothing
                        End Try
                        If Energy IsNot Nothing Then
                            If EnergyList IsNot Nothing Then
                                If EnergyList.ContainsKey(("K" & Energy.dvRef.ToString)) = False Then
                                    If (Energy IsNot Nothing) AndAlso (Energy.dvRef = dv.HSRef) Then
                                        Try
                                            ' If the add fails, Continue For skips the data
                                            ' preload, so no data is loaded for a record that is
                                            ' not in the list.
                                            EnergyList.Add(("K" & Energy.dvRef.ToString), Energy)
                                        Catch ex As Exception
                                            WriteMon("Error", "Exception adding energy record for reference " & dv.HSRef.ToString & " to memory: " & ex.Message, "", 0, "HomeSeer", 0, True)
                                            Continue For
                                        End Try
                                        Try
                                            ' Preloads the record's data from one month ago
                                            ' through today, both at midnight; failures are
                                            ' ignored so that one bad record does not stop the
                                            ' loop.
                                            Energy.GetData(Now.AddMonths(-1).Date, Now.Date)
                                        Catch
                                            'skip
                                        End Try
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            WriteMon("Error", "Exception loading Energy data for devices: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Copies the staged value and string into the live fields and clears the change flag, applying
    ''' a pending change without calling CommitDeviceStatusNow.
    ''' </summary>
    Friend Sub ChangeDeviceStatus_NoTrigger(ByRef dv As Classes.DeviceClass)
        If (dv Is Nothing) Then Exit Sub
        dv.HSdevValue = dv.NewDevValue
        dv.HSdevString = dv.NewDevString
        dv.ChangedValueORString = False
    End Sub

End Module
