' Helpers for device bookkeeping and text-to-speech. DV_Request is overloaded by parameter type to
' list, add, delete or clear the entries in DeviceListSync, keyed "K" plus the device reference.
' RemoveDeviceFromHomeSeer deletes the database row first, then the list entry through DV_Request,
' then energy and category data. Device deletion also removes the reference from the TechAddress
' map and updates parent/child links and display order. SpeakToFilelocal renders text to an audio
' file with a chosen voice, after passing the text through ModifySpeak.
Imports System.Globalization
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports Scheduler.Classes
Imports Scheduler.AlvoTra

Partial Module Global_Utils
    Public Function IsCSharpScript(ByVal script_name As String) As Boolean

        ' Lower-casing the extension first makes the match case-insensitive, so "Script.CS" counts
        ' as C#.
        If Path.GetExtension(script_name).ToLower().EndsWith(".cs") Then
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' Removal order is database row, then in-memory list entry, then energy and category data.
    ''' Only a failure in those outer steps logs an error and returns False. Energy-cleanup failures
    ''' are ignored, so they still end in True.
    ''' </summary>
    Public Function RemoveDeviceFromHomeSeer(ByRef dv As DeviceClass) As Boolean
        ' This function removes a device from the homeseer config:

        ' HomeSeer handles deleting events for device(s) that no longer exist.
        ' Just let HomeSeer detect and handle that.

        If dv Is Nothing Then Return False
        ' The reference is copied before any removal so the energy keys can still be built from it
        ' afterwards.
        Dim dvRef As Integer = dv.HSRef
        Dim DevName As String = ""
        Try
            ' The name is only used for error messages, so a failure to get it falls back to a
            ' placeholder rather than stopping the removal.
            DevName = DeviceName(dv, False)
        Catch ex As Exception
            DevName = "(Unknown)"
        End Try
        Try
            DevName = DevName & ", Ref=" & dv.HSRef.ToString
        Catch
        End Try
        Try
            Database_Utils.DoDBConfigItem(DBDoWhat.DeleteDevice, 0, dv.HSRef)
            DV_Request(DeviceList_Request.Delete_Device, dv.HSRef)
            If EnergyList IsNot Nothing Then
                ' Energy entries use the same "K" plus reference key format as the device list.
                If EnergyList.ContainsKey("K" & dvRef.ToString) Then
                    Try
                        EnergyList.Remove("K" & dvRef.ToString)
                    Catch
                    End Try
                End If
            End If
            If HSDBEnergy IsNot Nothing Then
                Try
                    HSDBEnergy.DeleteEnergy(dvRef)
                Catch
                End Try
            End If
            gCategories.RemoveAllCategoriesFromDevice(dv.HSRef)
        Catch
            fDEBUG_DATABASE("A device failed to be removed from the database.(D)  Device=" & DevName)
            WriteMon("Error", "A device failed to be removed from the database.(D)  Device=" & DevName & " (It is not being removed from the system.)", "", 0, "HomeSeer", 0, True)
            Return False
        End Try
        Return True
    End Function
    'Returns true if a Device  with loc, loc2, and nam already exists in
    'the devices database
    Public Function DeviceExistsLocationName(ByRef loc As String, ByRef loc2 As String, ByRef Nam As String) As Boolean

        ' The parameters are ByRef, so a caller's Nothing variables come back as empty strings.
        If loc Is Nothing Then loc = ""
        If loc2 Is Nothing Then loc2 = ""
        If Nam Is Nothing Then Nam = ""

        Dim dv As DeviceClass = Nothing

        Dim EN As clsDeviceEnumeration
        ' Scans every device from a fresh enumerator and returns True on the first match; no
        ' enumerator means False.
        EN = DV_Request(DeviceList_Request.Get_Enumerator)
        If EN Is Nothing Then Return False
        Do Until EN.Finished
            dv = EN.GetNext
            If dv IsNot Nothing Then
                ' Missing device fields are written back as empty strings so the comparison below
                ' cannot hit Nothing.
                If dv.HSLocation Is Nothing Then dv.HSLocation = ""
                If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""
                If dv.HSName Is Nothing Then dv.HSName = ""
                ' Matching ignores case and surrounding spaces, so " Kitchen " equals "KITCHEN".
                ' All three fields must match.
                If (dv.HSLocation.Trim.ToUpper = loc.Trim.ToUpper) And (dv.HSLocation2.Trim.ToUpper = loc2.Trim.ToUpper) And (dv.HSName.Trim.ToUpper = Nam.Trim.ToUpper) Then
                    Return True
                End If
            End If
        Loop

        Return False
    End Function
    Public Function DV_Request(ByVal RQType As DeviceList_Request, Optional ByVal user As String = "") As clsDeviceEnumeration
        Dim ret_val As clsDeviceEnumeration = Nothing
        Try
            ' Build the array
            Select Case RQType

                ' Returns a freshly loaded enumeration on each call rather than a shared one.
                Case DeviceList_Request.Get_Enumerator

                    ret_val = New clsDeviceEnumeration
                    ret_val.LoadIt()
                    Return ret_val
                Case DeviceList_Request.Get_Enumerator_User
                    ' The user and filter flag are set before LoadIt, which is when the
                    ' enumeration is built.
                    ret_val = New clsDeviceEnumeration()
                    ret_val.user = user
                    ret_val.filterByUser = True
                    ret_val.LoadIt()
                    Return ret_val

                ' Clearing returns Nothing, the same value returned after an error.
                Case DeviceList_Request.z_Clear_Device_List
                    SyncLock DeviceListSync.SyncRoot
                        DeviceListSync.Clear()
                    End SyncLock

            End Select
        Catch ex As Exception
            ' Errors are not logged during shutdown. The caller gets Nothing either way.
            If gInShutDown = False Then WriteMon("Error", "DV_Request general error: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Finds the first TechAddress entry whose value is either the given reference or an integer
    ''' array containing it, then removes only that reference. Example: a key mapped to {5,7,9} with
    ''' iRef 7 ends mapped to {5,9}. Returns True even when nothing matched; False only on an
    ''' exception.
    ''' </summary>
    Friend Function TechAddress_Remove(ByVal iRef As Integer) As Boolean

        Try
            Dim Ref2 As Integer
            Dim Key2 As Object = Nothing
            Dim dict As IDictionaryEnumerator = Nothing
            Dim found As Boolean = False
            dict = TechAddress.GetEnumerator
            While dict.MoveNext
                If dict.Value IsNot Nothing Then
                    If TypeOf dict.Value Is Integer Then
                        ' A lone integer value is compared directly with the reference; a
                        ' non-matching value moves the scan to the next entry.
                        Ref2 = Convert.ToInt32(Val(dict.Value.ToString))
                        If Ref2 <> iRef Then Continue While
                        Key2 = dict.Key
                        found = True
                        Exit While
                    ElseIf TypeOf dict.Value Is Array Then
                        ' Exit While leaves both loops at once, so Key2 holds the first key found.
                        For Each val As Integer In DirectCast(dict.Value, Integer())
                            Ref2 = val
                            If Ref2 = iRef Then
                                Key2 = dict.Key
                                found = True
                                Exit While
                            End If
                        Next
                    End If
                End If
            End While
            If found And Key2 IsNot Nothing Then

                Dim otemp As Object = Nothing
                otemp = TechAddress.Item(Key2)

                ' A single-reference entry is dropped entirely.
                If TypeOf otemp Is Integer Then
                    TechAddress.Remove(Key2)
                ElseIf TypeOf otemp Is Array Then
                    Dim arr As Integer() = DirectCast(otemp, Integer())
                    Dim tlist As New List(Of Integer)
                    For Each val As Integer In arr
                        Ref2 = val
                        If Ref2 <> iRef Then
                            tlist.Add(Ref2)
                        End If
                    Next
                    ' The key is re-added with the remaining references. An array that would
                    ' become empty removes the key instead.
                    If tlist.Count > 0 Then
                        TechAddress.Remove(Key2)
                        TechAddress.Add(Key2, tlist.ToArray)
                    Else
                        TechAddress.Remove(Key2)
                    End If
                End If

            End If
        Catch ex As Exception
            Return False
        End Try
        Return True


    End Function
    ''' <summary>
    ''' Delete_Device removes one device by reference and returns True only if it was in the list.
    ''' An unknown reference falls through to False.
    ''' </summary>
    Public Function DV_Request(ByVal RQType As DeviceList_Request, ByVal Param As Integer) As Boolean


        Try
            ' Build the array
            Select Case RQType
                Case DeviceList_Request.Delete_Device
                    Dim devc As DeviceClass = Nothing
                    Dim tStr As String = ""
                    Dim masterdev As DeviceClass = Nothing
                    devc = Nothing
                    Try
                        devc = DirectCast(DeviceListSync("K" & Param.ToString), DeviceClass)
                        If Not (devc Is Nothing) Then
                            ' Check to see if we are a virtual slave.  If so,
                            ' We need to remove ourself from the Master.
                            Dim isSlave As Boolean
                            Dim MasterRef As Integer
                            ' For a child device, the first associated reference is taken as its
                            ' parent. If that lookup fails, MasterRef stays 0 and the
                            ' display-order step below is skipped.
                            If devc.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child Then
                                isSlave = True
                                ' We have slave status, so find out who the Master is
                                Try
                                    MasterRef = devc.HSAssociatedDevices(0)
                                    masterdev = GetDeviceByRef(MasterRef)
                                Catch ex As Exception
                                    MasterRef = 0
                                End Try
                            End If
                            ' The name is read before the entry is removed, because the change
                            ' event below needs it.
                            tStr = DeviceName(devc, False)
                            TechAddress_Remove(Param)

                            ' The associated references are saved before removal, since they are
                            ' used after the device object is released.
                            Dim SavedAssociatedDevices() As Integer = devc.HSAssociatedDevices

                            SyncLock DeviceListSync.SyncRoot
                                DeviceListSync.Remove("K" & Param.ToString)
                            End SyncLock
                            'update the master
                            If isSlave And (masterdev IsNot Nothing) Then
                                ' Unlinks the deleted child from its parent's associated list
                                ' before the parent's display order is renumbered.
                                masterdev.HSAssociatedDevice_Remove(Param)
                            End If
                            gTimeLastDeviceRemoved = Date.Now
                            devc = Nothing
                            SetConfigChangeEvent(ConfigChangeType.change_device, 0, Param, Delete_Add_Change.Delete, tStr)
                            If SavedAssociatedDevices IsNot Nothing AndAlso SavedAssociatedDevices.Count >= 1 Then
                                Dim childdev As DeviceClass = Nothing
                                ' For a non-child device, every associated reference of 1 or more
                                ' is also dropped from the list. No change event or TechAddress
                                ' cleanup is done for them here.
                                If Not isSlave Then
                                    ' A master is gone, so remove its slaves too
                                    For Each childRef As Integer In SavedAssociatedDevices
                                        If childRef >= 1 Then
                                            childdev = Nothing
                                            Try
                                                childdev = DirectCast(DeviceListSync("K" & childRef.ToString), DeviceClass)
                                            Catch ex As Exception
                                                childdev = Nothing
                                            End Try
                                            If childdev IsNot Nothing Then
                                                SyncLock DeviceListSync.SyncRoot
                                                    DeviceListSync.Remove("K" & childRef.ToString)
                                                End SyncLock
                                            End If
                                        End If
                                    Next
                                End If
                                ' Renumbers the parent's remaining children so their DisplayIndex
                                ' values close the gap left by the deleted one.
                                If MasterRef <> 0 AndAlso masterdev IsNot Nothing Then
                                    ' Close the gap in the display order of the remaining slaves
                                    Dim keepLooking As Boolean = True
                                    Dim nextIndex As Integer = 1
                                    Dim lastIndex As Integer = 0
                                    ' Finds the longest unbroken run of indexes starting at 1.
                                    ' Example: remaining indexes 1, 2, 4, 5 give lastIndex 2. The
                                    ' loop stops once nextIndex reaches the child count or no
                                    ' child has the next index.
                                    Do
                                        For Each slaveRef As Integer In masterdev.HSAssociatedDevices
                                            Dim slavedev As DeviceClass = GetDeviceByRef(slaveRef)
                                            If slavedev IsNot Nothing AndAlso slavedev.DisplayIndex = nextIndex Then
                                                lastIndex = nextIndex
                                                nextIndex += 1
                                                ' Continue Do goes to the Loop While test, so the
                                                ' search starts over for the next index.
                                                Continue Do
                                            End If
                                        Next
                                        keepLooking = False
                                    Loop While keepLooking And nextIndex < masterdev.HSAssociatedDevices.Count
                                    For Each slaveRef As Integer In masterdev.HSAssociatedDevices
                                        Dim slavedev As DeviceClass = GetDeviceByRef(slaveRef)
                                        ' Continuing the example, indexes above 3 are shifted down
                                        ' by one: 4 becomes 3 and 5 becomes 4.
                                        If slavedev IsNot Nothing AndAlso slavedev.DisplayIndex > lastIndex + 1 Then
                                            slavedev.DisplayIndex -= 1
                                        End If
                                    Next
                                End If
                            End If
                            Return True
                        End If
                    Catch ex As Exception
                        Return False
                    End Try

                Case DeviceList_Request.z_Clear_Device_List
                    SyncLock DeviceListSync.SyncRoot
                        DeviceListSync.Clear()
                    End SyncLock
                    ' Besides the device list, this clears TechAddress_Real. The DeviceClass
                    ' overload clears TechAddress instead.
                    TechAddress_Real.Clear()
                    Return False

            End Select
        Catch ex As Exception
            If gInShutDown = False Then WriteMon("Error", "DV_Request general error: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return False

    End Function
    ''' <summary>
    ''' Add_Device stores the device under "K" plus its reference. A reference of 0 is first
    ''' replaced by a generated one. An existing key rejects the add with False.
    ''' </summary>
    Public Function DV_Request(ByVal RQType As DeviceList_Request, ByVal Param As DeviceClass) As Boolean
        Try
            ' Build the array
            Select Case RQType
                Case DeviceList_Request.Add_Device
                    Try
                        If (TypeOf Param Is DeviceClass) = False Then
                            WriteMon("Error", "Could not add device - invalid object passed to DV_Request: " & Param.GetType.Name, "", 0, "HomeSeer", 0, True)
                            Return False
                        End If
                        If Param.HSRef = 0 Then
                            Param.HSRef = GenDevRef()
                        End If
                        ' The duplicate check is made before taking the lock; only the Add itself
                        ' runs inside the lock.
                        If DeviceListSync.ContainsKey("K" & Param.HSRef.ToString) Then
                            WriteMon("Error", "Device could not be added - duplicate device reference ID: " & Param.HSRef.ToString, "", 0, "HomeSeer", 0, True)
                            Return False
                        End If
                        Try
                            SyncLock DeviceListSync.SyncRoot
                                DeviceListSync.Add("K" & Param.HSRef.ToString, Param)
                            End SyncLock
                            gTimeLastDeviceAdded = Date.Now
                        Catch ex As Exception
                            WriteMon("Error", "Exception adding device " & DeviceName(Param, False) & " to HomeSeer: " & ex.Message, "", 0, "HomeSeer", 0, True)
                            Return False
                        End Try
                        Return True

                    Catch ex As Exception
                        ' Any exception in the checks above leads here. A new reference is
                        ' generated and the add is retried once, without the duplicate check.
                        Param.HSRef = GenDevRef()
                        Try
                            Try
                                SyncLock DeviceListSync.SyncRoot
                                    DeviceListSync.Add("K" & Param.HSRef.ToString, Param)
                                End SyncLock
                                gTimeLastDeviceAdded = Date.Now
                            Catch ex3 As Exception
                                WriteMon("Error", "Exception(3) adding device " & DeviceName(Param, False) & " to HomeSeer: " & ex3.Message, "", 0, "HomeSeer", 0, True)
                                Return False
                            End Try
                            Return True
                        Catch ex2 As Exception
                            WriteMon("Error", "DV_Request on Add: " & ex2.Message, "", 0, "HomeSeer", 0, True)
                            Return False
                        End Try
                    End Try

                Case DeviceList_Request.z_Clear_Device_List
                    SyncLock DeviceListSync.SyncRoot
                        DeviceListSync.Clear()
                    End SyncLock
                    TechAddress.Clear()
                    Return False

            End Select
        Catch ex As Exception
            If gInShutDown = False Then WriteMon("Error", "DV_Request general error: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return False

    End Function
    Public Function DayOfWeekAbbreviation(ByVal dow As DayOfWeek) As String
        ' AbbreviatedDayNames starts at Sunday, matching the DayOfWeek numbering, so Monday (1)
        ' gives "Mon" under an English culture.
        Return CultureInfo.CurrentCulture.DateTimeFormat.AbbreviatedDayNames(CInt(dow))
    End Function
    Public Function SpeakToFilelocal(ByVal txt1 As String, ByVal vname As String, ByVal FileName As String) As Boolean
        ' Returns False without writing a file while gCatchingUp is set, or when the text is blank
        ' after trimming.
        If gCatchingUp Then Return False
        Dim ttStr As String = ""
        ttStr = txt1.Trim
        If ttStr = "" Then Return False
        Dim VoiceExists As Boolean = False
        Dim fs1 As SpeechLib.SpFileStream = Nothing
        Try
            ' Replacement variables are expanded before speaking. The XML flag below means the
            ' text is also read as speech markup.
            ttStr = ModifySpeak(ttStr)

            If (vname <> "") AndAlso vname.Contains("(V5)") Then
                ' A "(V5)" marker is stripped so the rest of the name can match the installed
                ' voice descriptions exactly.
                vname = Replace(vname, "(V5)", "").Trim
            End If
            Dim sv As SpeechLib.SpVoice = Nothing
            sv = New SpeechLib.SpVoice
            Dim VV As SpeechLib.ISpeechObjectToken
            For Each VV In sv.GetVoices("", "")
                Dim ss As String = VV.GetDescription(0)
                If ss = vname Then
                    sv.Voice = VV
                    VoiceExists = True
                    Exit For
                End If
            Next
            ' If the requested voice is not installed, it falls back to the voice in
            ' gHSTouchTTSVoice. If that is also missing, the engine's default voice is kept.
            If Not (VoiceExists) Then
                For Each VV In sv.GetVoices("", "")
                    Dim ss As String = VV.GetDescription(0)
                    If ss = gHSTouchTTSVoice Then
                        sv.Voice = VV
                        Exit For
                    End If
                Next
            End If
            fs1 = New SpeechLib.SpFileStream
            fs1.Open(FileName, SpeechLib.SpeechStreamFileMode.SSFMCreateForWrite, False)
            ' Keeps the output format fixed when the file stream is attached.
            sv.AllowAudioOutputFormatChangesOnNextSet = False
            sv.AudioOutputStream = fs1
            ' Speech runs asynchronously into the file stream, so the file must stay open until it
            ' finishes.
            sv.Speak(ttStr, SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync Or SpeechLib.SpeechVoiceSpeakFlags.SVSFIsXML)
            Dim waited As New Stopwatch
            waited.Start()
            ' Waits in one-second steps for up to about ten seconds, then closes the file whether
            ' or not speech has finished. The result is still True.
            While sv.WaitUntilDone(1000) = False AndAlso waited.ElapsedMilliseconds <= 10000
            End While
            fs1.Close()
            fs1 = Nothing
            sv = Nothing
        Catch ex As Exception
            ' Closes a stream left open by the failure before logging and returning False.
            If fs1 IsNot Nothing Then
                Try
                    fs1.Close()
                Catch
                End Try
            End If
            WriteMon("Error", "In SpeakToFile: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns the text with replacement variables expanded. The ByRef argument itself is not
    ''' changed.
    ''' </summary>
    Public Function ModifySpeak(ByRef txt1 As String) As String
        Dim tempStr As String = ""
        tempStr = txt1
        tempStr = ReplacementVariables(tempStr, False)
        Return tempStr
    End Function
End Module
