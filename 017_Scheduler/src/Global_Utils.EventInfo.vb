' Helpers for the host program, in three groups: finding and ending operating-system processes by
' ID, by name or by plug-in executable; small device and logging checks that look devices up in
' DeviceListSync under the key "K" plus the reference number; and turning events and event groups
' from EventManager into flat summary records of names, flags, counts and type strings.
' Event_Data_Process and Event_Group_Process do the conversion, and the *_Real functions fetch one
' item, a group or everything from EventManager and feed it through them. Other shared state used
' here is gExePath, assemName and gBrowserExec.
Option Strict On
Option Explicit On
Imports System.Net.Mail
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Diagnostics
Imports System.Drawing
Imports HomeSeerAPI
Imports Scheduler.Classes

Partial Module Global_Utils

    ''' <summary>
    ''' Ends the process whose ID matches, returning True only if it was still running and Kill was
    ''' called. The two Try blocks swallow every exception, so a process that cannot be read or
    ''' killed just yields False.
    ''' </summary>
    Public Function KillUnmanagedProcessByID(iProcID As Integer) As Boolean
        Try
            Dim allProcs() As Process = Process.GetProcesses()

            ' The scan runs only when the process array holds more than one entry.
            If UBound(allProcs) > 0 Then
                For p1 As Integer = 0 To UBound(allProcs)

                    Try
                        If allProcs(p1).Id = iProcID Then
                            If allProcs(p1).HasExited = False Then
                                Console.WriteLine("Killing process...")
                                allProcs(p1).Kill()
                                allProcs(p1).Dispose()
                                Return True
                            End If
                        End If

                    Catch ex As Exception
                    End Try
                Next
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The name is matched case-insensitively with ".EXE" removed, so "hspi_x.exe" becomes "HSPI_X"
    ''' and matches a process named "Hspi_X". Only the first process with that name is handled, and
    ''' the sub exits after it whether or not a kill happened.
    ''' </summary>
    Public Sub KillUnmanagedProcess(sProcName As String, Optional WaitMS As Integer = 0, Optional ID As Integer = 0)
        ' This will kill any process running on windows or mono
        ' if it doesn't already have a handle.
        Try
            Dim allProcs() As Process = Process.GetProcesses
            sProcName = sProcName.ToUpper
            sProcName = sProcName.Replace(".EXE", "")
            If UBound(allProcs) > 0 Then
                For p1 As Integer = 0 To UBound(allProcs)

                    Try
                        If allProcs(p1).ProcessName.Trim.ToUpper = sProcName.Trim.ToUpper Then
                            ' With WaitMS set, the process gets that long to exit on its own
                            ' before it is killed.
                            If WaitMS > 0 Then
                                allProcs(p1).WaitForExit(WaitMS)
                            End If
                            If allProcs(p1).HasExited = False Then
                                Console.WriteLine("Killing process...")
                                allProcs(p1).Kill()
                                allProcs(p1).Dispose()
                            End If
                            Exit Sub
                        End If
                    Catch ex As Exception When Err.Number <> 5
                    Catch ex2 As Exception When Err.Number = 5
                    End Try
                Next
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Counts the associated child references that are 1 or more and resolve to a DeviceClass in
    ''' DeviceListSync. For example, refs {12, 0, 40} with only "K12" present give 1, because 0 is
    ''' skipped and a failed lookup or cast is caught and not counted.
    ''' </summary>
    Friend Function Kid_Count(ByRef DV As DeviceClass) As Int32
        If DV Is Nothing Then Return 0
        Dim iCt As Int32 = 0
        Dim kid As DeviceClass = Nothing
        If DV.HSAssociatedDevices Is Nothing Then Return 0
        If DV.HSAssociatedDevices.Count < 1 Then Return 0

        For Each refkid In DV.HSAssociatedDevices
            If refkid < 1 Then Continue For

            kid = Nothing
            Try
                kid = DirectCast(DeviceListSync(("K" + refkid.ToString)), DeviceClass)
            Catch ex As Exception
                kid = Nothing
            End Try
            If kid IsNot Nothing Then
                iCt += 1
            End If
        Next
        Return iCt
    End Function

    ''' <summary>
    ''' Ends processes whose names start with "HSPI_" or "HSPI#" and have an executable of the same
    ''' name in the top level of gExePath, logging each one through WriteMon first.
    ''' </summary>
    Public Sub KillPluginProcesses()
        Dim allProcs() As Process
        ' The file list is taken before the Try, so an error listing gExePath reaches the caller.
        Dim plugfiles = My.Computer.FileSystem.GetFiles(gExePath, FileIO.SearchOption.SearchTopLevelOnly, "*.exe")
        Try
            allProcs = Process.GetProcesses

            If UBound(allProcs) > 0 Then
                For p1 As Integer = 0 To UBound(allProcs)

                    Try
                        If allProcs(p1).ProcessName.Length > 5 Then
                            If (allProcs(p1).ProcessName.Trim.ToUpper.StartsWith("HSPI_") Or allProcs(p1).ProcessName.Trim.ToUpper.StartsWith("HSPI#")) Then
                                For Each plug In plugfiles
                                    ' Matching is a lowercase substring test on the full file
                                    ' path, so process "HSPI_Z" matches a path ending in
                                    ' "hspi_z.exe".
                                    If plug.ToLower.Contains(allProcs(p1).ProcessName.ToLower + ".exe") Then
                                        WriteMon("System", "Ending plug-in process " + allProcs(p1).ProcessName, "", 0, "HomeSeer", 0, True)
                                        allProcs(p1).Kill()
                                        allProcs(p1).Dispose()
                                    End If
                                Next
                            End If

                        End If
                    Catch ex As Exception When Err.Number <> 5
                    Catch ex2 As Exception When Err.Number = 5
                    End Try


                Next

            End If
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Case-insensitive check by process name; only a trailing ".EXE" is removed, so "Foo.exe" is
    ''' compared as "FOO".
    ''' </summary>
    Public Function IsEXERunning(exename As String) As Boolean
        exename = exename.ToUpper
        If exename.EndsWith(".EXE") Then exename = Mid(exename, 1, Len(exename) - 4)
        Dim allProcs() As Process = Process.GetProcesses
        If UBound(allProcs) > 0 Then
            For p1 As Integer = 0 To UBound(allProcs)
                Try
                    If allProcs(p1).ProcessName.Trim.ToUpper = exename Then
                        Return True
                    End If
                Catch ex As Exception When Err.Number <> 5
                Catch ex2 As Exception When Err.Number = 5
                End Try

            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Starts installvr.exe from the program folder at normal priority through LaunchApp.
    ''' </summary>
    Public Sub InstallVR()
        LaunchApp(gExePath + "\installvr.exe", "", "", ProcessPriorityClass.Normal)
    End Sub

    ''' <summary>
    ''' Provides a quick check to see if  an email address is valid.
    ''' </summary>
    ''' <param name="eAddress">Email address to verify.</param>
    ''' <returns>True if it is a valid address.</returns>
    ''' <remarks>This is a simple validity check based on the format, there could still be invalid email addresses not detected.</remarks>
    Friend Function ValidEmailAddress(ByRef eAddress As String) As Boolean
        ' Nothing, empty and whitespace-only input are all rejected before the regex runs.
        If eAddress Is Nothing Then Return False
        If String.IsNullOrEmpty(eAddress) Then Return False
        If String.IsNullOrEmpty(eAddress.Trim) Then Return False
        ' The local part and each domain label must begin and end with a letter or digit, and the
        ' last label must be 2 to 9 letters, so a local part ending in a dot or a one-letter
        ' top-level label fails.
        Dim pattern As String = "^([0-9a-zA-Z]([-\.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$"
        If Regex.IsMatch(eAddress, pattern) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A pattern counts as valid if it compiles to a regex assembly; any exception from compiling,
    ''' not only ArgumentException, gives False.
    ''' </summary>
    Friend Function RegExPatternValid(ByRef Pattern As String) As Boolean
        If Pattern Is Nothing Then Return False
        If String.IsNullOrEmpty(Pattern) Then Return False
        If String.IsNullOrEmpty(Pattern.Trim) Then Return False
        Try
            Dim InfoRegEx As New RegexCompilationInfo(Pattern, RegexOptions.Compiled, "RegExTest", _
             "HomeSeer.Scheduler.Events.RegExTest", False)
            Dim InfosRegEx = New RegexCompilationInfo() {InfoRegEx}
            ' assemName is shared module state and is created once, on first use, then reused by
            ' later calls.
            If assemName Is Nothing Then
                assemName = New System.Reflection.AssemblyName("HomeSeerRegexLib, Version=1.0.0.1001, Culture=neutral, PublicKeyToken=null")
            End If

            Regex.CompileToAssembly(InfosRegEx, assemName)
        Catch a As System.ArgumentException
            Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' A device counts as I/O when its interface name is non-blank. A Nothing interface is replaced
    ''' with an empty string on the device itself, so this check changes the passed object.
    ''' </summary>
    Public Function DeviceIsIO(ByRef dv As DeviceClass) As Boolean
        If dv Is Nothing Then Return False
        If dv.HSInterface Is Nothing Then dv.HSInterface = ""
        If String.IsNullOrEmpty(dv.HSInterface.Trim) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Virtual is simply the opposite of DeviceIsIO for a non-Nothing device.
    ''' </summary>
    Public Function DeviceIsVirtual(ByRef dv As DeviceClass) As Boolean
        If dv Is Nothing Then Return False
        If DeviceIsIO(dv) = True Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Logging is allowed by default and refused only when the device is found and has the NO_LOG
    ''' flag. An empty device list, a ref below 1, a missing device or any lookup error all return
    ''' True.
    ''' </summary>
    Friend Function OKToLog(ByVal ref As Integer) As Boolean
        If DeviceListSync.Count = 0 Then Return True
        If ref < 1 Then Return True
        Dim dv As DeviceClass = Nothing
        Try
            dv = DirectCast(DeviceListSync(("K" + ref.ToString)), DeviceClass)
            If dv Is Nothing Then Return True

            If dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) = True Then Return False
            Return True
        Catch ex As Exception
            Return True
        End Try

    End Function

    ''' <summary>
    ''' Same rule as the reference overload, except that an exception from the flag check is logged
    ''' before True is returned.
    ''' </summary>
    Friend Function OKToLog(ByRef dv As DeviceClass) As Boolean
        If DeviceListSync.Count = 0 Then Return True
        If dv Is Nothing Then Return True
        Try
            If dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) = True Then Return False
            Return True
        Catch ex As Exception
            WriteMon("Error", "OKToLog error, " + ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Looks up the program that opens an HTML file from the program folder and stores its path in
    ''' gBrowserExec. On Error Resume Next lets every step run even if an earlier one fails.
    ''' </summary>
    Public Sub GetDefaultBrowser()
        'Finds the Default Browser
        Dim x As Integer
        Dim sLoc As String = ""
        'Long version just in case the call fails...
        On Error Resume Next
        ' The string is pre-filled with 255 spaces so FindExecutable has a buffer to write the
        ' path into; Trim then removes the unused padding.
        gBrowserExec = Space(255)
        x = FindExecutable(gExePath + "\html\tail.htm", sLoc, gBrowserExec)
        gBrowserExec = gBrowserExec.Trim
        ' FindExecutable returns a value above 32 on success, so 32 or less means no associated
        ' program was found.
        If x <= 32 Or IsNothing(gBrowserExec) Then
            WriteMon("System", "Could not find associated Browser", "", 0, "HomeSeer", 0, True)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no EventManager, when the group lookup throws or finds
    ''' nothing, or when converting the group throws.
    ''' </summary>
    Friend Function Event_Group_Info_Real(GroupRef As Integer) As strEventGroupData
        If EventManager Is Nothing Then Return Nothing
        Dim grp As Classes.EventGroup = Nothing
        Try
            grp = EventManager.GetEvGroup(GroupRef)
        Catch ex As Exception
            grp = Nothing
        End Try
        If grp Is Nothing Then Return Nothing
        Dim ev_data As strEventGroupData
        Try
            ev_data = Event_Group_Process(grp)
        Catch ex As Exception
            Return Nothing
        End Try

        Return ev_data

    End Function

    ''' <summary>
    ''' Actions and conditions are read in separate Try blocks, so a failure in one still lets the
    ''' other and the group ID and name be filled in.
    ''' </summary>
    Private Function Event_Group_Process(ByRef evGroup As Classes.EventGroup) As strEventGroupData
        If evGroup Is Nothing Then Return Nothing

        Dim ev_data As strEventGroupData = Nothing

        Try
            If evGroup.GlobalActions IsNot Nothing Then
                ' The count is stored before the list is read, so the count can be above zero
                ' while Global_Actions stays unset if GetAll returns nothing.
                ev_data.Global_Actions_Count = evGroup.GlobalActions.Count
                If evGroup.GlobalActions.Count > 0 Then
                    Dim groups = evGroup.GlobalActions.GetAll
                    If groups IsNot Nothing Then
                        If groups.Count > 0 Then
                            Dim act_types As New List(Of String)
                            For Each i In groups
                                ' Nothing entries are skipped, so the array can be shorter than
                                ' Global_Actions_Count.
                                If i Is Nothing = False Then
                                    act_types.Add(i.Action_Type.ToString)
                                End If
                            Next
                            ev_data.Global_Actions = act_types.ToArray
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try


        Try
            If evGroup.GlobalConditions IsNot Nothing Then
                ' Same as for actions: the count is set first and Nothing entries are left out of
                ' Global_Conditions.
                ev_data.Global_Conditions_Count = evGroup.GlobalConditions.Count
                If evGroup.GlobalConditions.Count > 0 Then
                    Dim groups = evGroup.GlobalConditions.GetAll
                    If groups IsNot Nothing Then
                        If groups.Count > 0 Then
                            Dim trig_types As New List(Of String)
                            For Each i In groups
                                If i Is Nothing = False Then
                                    trig_types.Add(i.TriggerType.ToString)
                                End If
                            Next
                            ev_data.Global_Conditions = trig_types.ToArray
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        ' ID and name are set outside any Try, after both lists, so an error here reaches the
        ' caller.
        ev_data.GroupID = evGroup.Ref
        ev_data.GroupName = evGroup.Group

        Return ev_data
    End Function

    ''' <summary>
    ''' Returns Nothing when the manager is missing, the fetch fails or there are no groups;
    ''' otherwise an array of the groups that convert cleanly.
    ''' </summary>
    Friend Function Event_Group_Info_All_Real() As strEventGroupData()
        If EventManager Is Nothing Then Return Nothing
        Dim grp As Classes.EventGroup = Nothing
        Dim all_grps As List(Of Classes.EventGroup) = Nothing
        Try
            all_grps = EventManager.GetAllEvGroups
        Catch ex As Exception
            all_grps = Nothing
        End Try
        If all_grps Is Nothing Then Return Nothing
        If all_grps.Count < 1 Then Return Nothing
        Dim ev_data As strEventGroupData = Nothing
        Dim ev_data_list As New List(Of strEventGroupData)

        For Each grp In all_grps
            If grp Is Nothing = False Then
                ev_data = Nothing
                Try
                    ev_data = Event_Group_Process(grp)
                    ' A group with ID below 1 or a blank name is dropped; a Nothing name throws on
                    ' Trim and is dropped through the Catch.
                    If (ev_data.GroupID < 1 Or String.IsNullOrEmpty(ev_data.GroupName.Trim)) Then Continue For
                    ev_data_list.Add(ev_data)
                Catch ex As Exception
                    ev_data = Nothing
                End Try
            End If
        Next

        Return ev_data_list.ToArray

    End Function

    ''' <summary>
    ''' A missing EventManager makes GetEvent throw, which is caught, so the result is Nothing.
    ''' </summary>
    Friend Function Event_Info_Real(evRef As Integer) As strEventData
        Dim ev As Classes.EventClass = Nothing
        Try
            ev = EventManager.GetEvent(evRef)
        Catch ex As Exception
            ev = Nothing
        End Try
        If ev Is Nothing Then Return Nothing
        Return Event_Data_Process(ev)

    End Function

    ''' <summary>
    ''' Unlike Event_Info_Real, this does not check EventManager for Nothing before calling it.
    ''' </summary>
    Friend Function Event_Info_All_Real() As strEventData()
        Dim evs As List(Of Classes.EventClass) = Nothing
        evs = EventManager.GetEvents("All Groups", "All Types")

        If evs Is Nothing Then Return Nothing
        If evs.Count < 1 Then Return Nothing
        Dim evds As New List(Of Global.HomeSeerAPI.strEventData)
        Dim ed As strEventData = New strEventData
        For Each ev In evs
            If (ev IsNot Nothing) Then
                ed = Event_Data_Process(ev)

                Try
                    ' Results with no event name are left out, including a result that
                    ' Event_Data_Process reset on its error path.
                    If (ed.Event_Name IsNot Nothing) Then
                        evds.Add(ed)
                    End If
                Catch evdse As Exception
                    WriteMon("Event_Info_All", "Exception generating event information for " + Global_Utils.EventName(ev) + ":=" + evdse.Message, "#FF0000", 0, "HomeSeer", 0, True)
                End Try

            End If
        Next

        Return evds.ToArray()

    End Function

    ''' <summary>
    ''' Every non-Nothing event in the group is added as converted, with no name filter as in
    ''' Event_Info_All_Real.
    ''' </summary>
    Friend Function Event_Info_Group_Real(GroupID As Integer) As strEventData()
        Dim evt As List(Of Classes.EventClass) = Nothing
        evt = EventManager.GetEvents(GroupID, "All Types")
        If evt Is Nothing Then Return Nothing
        If evt.Count < 1 Then Return Nothing
        Dim ret As New List(Of strEventData)


        For Each ev In evt
            If (ev IsNot Nothing) Then
                ret.Add(Event_Data_Process(ev))
            End If
        Next
        Return ret.ToArray()
    End Function

    ''' <summary>
    ''' Width and height stay at their defaults when the file is missing, cannot be loaded or
    ''' throws.
    ''' </summary>
    Friend Function GetGraphicDimensions(GFile As String) As ImageDimensions
        Dim return_info As ImageDimensions = Nothing
        Dim tI As Image = Nothing
        Try
            If Not IO.File.Exists(GFile) Then Return return_info
            tI = Image.FromFile(GFile)

            If tI Is Nothing Then Return return_info
            return_info.Width = tI.Width
            return_info.Height = tI.Height
            Return return_info
        Catch ex As Exception
            Return return_info
        Finally
            ' Disposing in Finally releases the image and the file handle that Image.FromFile
            ' holds, on both the success and the failure paths.
            If tI IsNot Nothing Then tI.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Copies the event's identity, group, timing, flags, action descriptions and per-group trigger
    ''' descriptions into one record. An unexpected error resets the whole record and returns it
    ''' with Trigger_Groups cleared.
    ''' </summary>
    Private Function Event_Data_Process(ByRef ev As Classes.EventClass) As strEventData
        If ev Is Nothing Then Return Nothing
        Dim ret As New strEventData
        Try
            ret.Event_Name = ev.Name
            ret.Event_Ref = ev.evRef
            If ev.EvGroup IsNot Nothing Then
                ret.GroupName = ev.EvGroup.Group
                ret.GroupID = ev.EvGroup.Ref
            End If
            ret.Event_Type = ev.sType
            ret.UserNote = ev.UserNote
            ret.Last_Triggered = ev.Last_Trigger_Time
            Try
                ' The delay is stored in seconds, so 90 becomes 00:01:30; an invalid value is
                ' caught and the field keeps its default.
                ret.Retrigger_Delay = New TimeSpan(0, 0, ev.Retrigger_Delay)
            Catch ex As Exception

            End Try
            ret.Flag_Delayed_Event = ev.MiscCheck(evMISC.DELAYED_ACTION)
            ret.Flag_Delete_After_Trigger = ev.MiscCheck(evMISC.DEL_AFTER_TRIG)
            ret.Flag_Do_Not_Log = ev.MiscCheck(evMISC.EVNO_LOG)
            ' Enabled is the inverse of the DISABLED flag.
            ret.Flag_Enabled = Not ev.MiscCheck(evMISC.DISABLED)
            ret.Flag_Include_in_Powerfail = ev.MiscCheck(evMISC.INCLUDE_PF)
            ret.Flag_Priority_Event = ev.MiscCheck(evMISC.PRIORITY_EVENT)
            ret.Flag_Security = ev.MiscCheck(evMISC.SECURITY)
            Dim sN As String = ""
            If ev.Actions IsNot Nothing Then
                Dim tss As New List(Of String)
                ret.Action_Count = ev.Actions.Count
                If ev.Actions.Count > 0 Then
                    Dim ga() As EvAct_BASE = ev.Actions.GetAll
                    For Each a As EvAct_BASE In ga
                        Try
                            ' An action that is Nothing or throws is skipped, so Actions can hold
                            ' fewer entries than Action_Count.
                            If a Is Nothing Then Continue For
                            ' Plug-in actions are shown by type name only; the others become "type
                            ' : name", with fixed text if reading the name throws.
                            If (a.Action_Type = ACTION_TYPE.ACTION_PLUGIN) Then
                                sN = a.Action_Type.ToString()
                            Else
                                sN = a.Action_Type.ToString()
                                sN += " : "
                                Try
                                    sN += a.ActionName
                                Catch a2 As Exception
                                    sN += "(Action Name Unavailable)"
                                End Try
                            End If
                            tss.Add(sN)
                        Catch a1 As Exception
                        End Try
                    Next
                    ret.Actions = tss.ToArray
                End If
            End If

            Dim tr As List(Of strEventTriggerGroupData) = New List(Of strEventTriggerGroupData)
            Dim tem1 As Classes.EvTrig_BASE = Nothing

            If ev.Triggers IsNot Nothing Then
                ret.Trigger_Count = ev.Triggers.Count
                If ret.Trigger_Count > 0 Then
                    ' The group count is read only when there is at least one trigger, and groups
                    ' are visited by zero-based index.
                    ret.Trigger_Group_Count = ev.Triggers.GroupCount
                    For i = 0 To ret.Trigger_Group_Count - 1
                        Try
                            Dim trg As strEventTriggerGroupData = Nothing
                            Dim tss As List(Of String) = New List(Of String)
                            trg.GroupNumber = i
                            ' A group with no triggers is still added, with its Triggers array
                            ' left unset.
                            If ev.Triggers.CountInGroup(CShort(i)) > 0 Then
                                For j = 0 To ev.Triggers.CountInGroup(CShort(i)) - 1
                                    Try
                                        tem1 = ev.Triggers.GetOne(j, CShort(i))
                                        If tem1 Is Nothing Then Continue For
                                        ' Triggers use the same format as actions: type alone for
                                        ' plug-ins, "type : name" for the rest.
                                        If (tem1.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN) Then
                                            sN = tem1.TriggerType.ToString()
                                        Else
                                            sN = tem1.TriggerType.ToString()
                                            sN += " : "

                                            Try
                                                sN += tem1.TriggerName
                                            Catch ext As Exception
                                                sN += "(Trigger Name Unavailable)"
                                            End Try

                                        End If
                                        tss.Add(sN)
                                    Catch ext2 As Exception
                                    End Try
                                Next
                                trg.Triggers = tss.ToArray
                            End If
                            tr.Add(trg)
                        Catch exp As Exception
                        End Try
                    Next
                    ret.Trigger_Groups = tr.ToArray
                End If
            End If

            Return ret


        Catch ex As Exception
            ' Reset clears every field, which is why Event_Info_All_Real can spot this case by its
            ' missing name.
            ret = Nothing
            Dim TrigGroups As strEventTriggerGroupData() = Nothing
            ret.Trigger_Groups = TrigGroups
            Return ret
        End Try


    End Function

    ''' <summary>
    ''' Builds "group name" from the group and event names joined by a space, so group "Lights" and
    ''' event "Porch" give "Lights Porch".
    ''' </summary>
    Public Function EventName(ev As Classes.EventClass) As String
        If ev Is Nothing Then Return "(Event Not Found)"
        Return ev.EvGroup.Group + " " + ev.Name
    End Function

    ''' <summary>
    ''' Returns a different fixed text when EventManager is missing than when the event is not
    ''' found, and otherwise uses the same format as the overload that takes the event.
    ''' </summary>
    Public Function EventName(evRef As Integer) As String
        If EventManager Is Nothing Then Return "(Could not determine name)"
        Dim ev As EventClass = Nothing
        ev = EventManager.GetEvent(evRef)
        If ev Is Nothing Then Return "(Event Not Found)"
        Return ev.EvGroup.Group + " " + ev.Name
    End Function


End Module
