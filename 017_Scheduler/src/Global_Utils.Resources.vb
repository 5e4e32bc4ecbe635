' Helper routines for a scheduler plug-in: they build filter lists from the device enumeration,
' create default events, check running scripts, look up remote hosts, extract embedded resources,
' load script text, and convert text and time values. The list builders fill SortedList objects
' that the caller passes in. The event helpers rely on EventManager to hand out unique names,
' group IDs and event references. ReadScript and ProcScriptInclude call each other, so an include
' line pulls the included file inline. Script checks read the shared gScrActive table only while
' holding gScrActiveLock.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.IO
Imports System.Web
Imports System.Reflection
Imports System.Runtime.InteropServices

Imports HomeSeerAPI

Imports Newtonsoft.Json.Linq

Imports Scheduler.Classes

Partial Module Global_Utils

    ''' <summary>
    ''' Rebuilds three lookup lists from every device the user may access: locations, second
    ''' locations and device types. Keys are the trimmed, lower-cased text and values are the
    ''' trimmed text, so the first spelling seen wins and names that differ only in case are merged.
    ''' Any error stops the loop, is logged, and leaves whatever was gathered so far in the lists.
    ''' </summary>
    Public Sub SetLocationsList(ByRef gLocationsList As SortedList, ByRef gLocations2List As SortedList, ByRef gDeviceTypesList As SortedList, user As String, IncludeALL As Boolean)
        Dim cDV As DeviceClass = Nothing
        Dim s As String = ""

        gLocationsList.Clear()
        gLocations2List.Clear()
        gDeviceTypesList.Clear()

        ' The "All" entries are added before the device count is checked, so an empty device list
        ' still returns lists that hold just these entries when IncludeALL is set.
        If IncludeALL Then
            Try
                gDeviceTypesList.Add("All", "All")
            Catch ex As Exception
            End Try
            Try
                gLocationsList.Add("All", "All")
            Catch ex As Exception
            End Try
            If bUseLocation2 Then
                Try
                    gLocations2List.Add("All", "All")
                Catch ex As Exception
                End Try
            End If
        End If

        If (DeviceListSync.Count = 0) Then Exit Sub

        Try
            Dim colEnu As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator, "")
            While colEnu.Finished = False
                cDV = colEnu.GetNext

                If cDV IsNot Nothing Then
                    If CheckUserHasAccess(user, cDV.HSUserAccess) = False Then Continue While
                    ' Null properties are set to "" on the device object itself, not on a copy, so
                    ' later code sees the normalised value too.
                    If cDV.HSDevice_Type_String = Nothing Then cDV.HSDevice_Type_String = ""
                    s = cDV.HSDevice_Type_String
                    If String.IsNullOrEmpty(s.Trim) = False Then
                        Try
                            If gDeviceTypesList.ContainsKey(s.Trim.ToLower) = False Then
                                gDeviceTypesList.Add(s.Trim.ToLower, s.Trim)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                    s = ""
                    ' A device can add two entries to the type list: its free-text type string and
                    ' a label built from its API. For example, a plug-in device with interface "X"
                    ' adds "Type: Plug-In: X". An unrecognised API value gives its number plus the
                    ' type description.
                    If cDV.HSDeviceType IsNot Nothing Then
                        Select Case cDV.HSDeviceType.Device_API
                            Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In
                                If cDV.HSInterface = Nothing Then cDV.HSInterface = ""
                                If String.IsNullOrEmpty(cDV.HSInterface.Trim) Then
                                    s = "Type: Plug-In"
                                Else
                                    s = "Type: Plug-In: " & cDV.HSInterface.Trim
                                End If
                            Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Media
                                s = "Type: Music API"
                            Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Security
                                s = "Type: Security API"
                            Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                                s = "Type: Thermostat API"
                            Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.No_API
                                s = "Type: Not Set"
                            Case Else
                                s = "Type: " & CInt(cDV.HSDeviceType.Device_API).ToString & ", " & cDV.HSDeviceType.Device_Type_Description
                        End Select
                    End If
                    If String.IsNullOrEmpty(s.Trim) = False Then
                        Try
                            If gDeviceTypesList.ContainsKey(s.Trim.ToLower) = False Then
                                gDeviceTypesList.Add(s.Trim.ToLower, s.Trim)
                            End If
                        Catch ex As Exception
                        End Try
                    End If


                    If cDV.HSLocation = Nothing Then cDV.HSLocation = ""
                    s = cDV.HSLocation
                    ' Devices with a blank location are grouped under "Unknown" rather than left
                    ' out.
                    If String.IsNullOrEmpty(s.Trim) = True Then s = "Unknown"
                    If gLocationsList.ContainsKey(s.Trim.ToLower) = False Then
                        Try
                            gLocationsList.Add(s.Trim.ToLower, s.Trim)
                        Catch ex As Exception
                        End Try
                    End If

                    If bUseLocation2 Then
                        If cDV.HSLocation2 = Nothing Then cDV.HSLocation2 = ""
                        s = cDV.HSLocation2
                        If String.IsNullOrEmpty(s.Trim) = True Then s = "Unknown"
                        If gLocations2List.ContainsKey(s.Trim.ToLower) = False Then
                            Try
                                gLocations2List.Add(s.Trim.ToLower, s.Trim)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If

            End While
        Catch ex As Exception
            WriteMon("Error", "SetLocationsList error, " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

    End Sub

    ''' <summary>
    ''' DefaultEvent must run first because it assigns ev.evRef, which is then used as the key when
    ''' the event is saved through the database routine.
    ''' </summary>
    Public Sub DefaultAndAddEvent(ByRef ev As EventClass, new_name As String, Group As String, sType As String, Optional unique_name As Boolean = False)
        DefaultEvent(ev, unique_name, new_name, Group, sType)
        EventManager.AddEvent(ev)
        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef)
    End Sub

    ''' <summary>
    ''' Prepares a new event in place. It gives the event a name and a group, copies the global
    ''' disabled setting, assigns a fresh reference, and adds one manual trigger. It does not add
    ''' the event to EventManager; DefaultAndAddEvent does that.
    ''' </summary>
    Public Sub DefaultEvent(ByRef ev As EventClass, unique_name As Boolean, new_name As String, Group As String, sType As String)
        Dim EvGroup As EventGroup

        Try
            ' A blank or missing name, or any error while setting it, falls back to a name
            ' generated by MakeNameUnique from an empty string. A supplied name is made unique
            ' only when unique_name is True.
            If new_name IsNot Nothing AndAlso String.IsNullOrEmpty(new_name.Trim) = False Then
                If unique_name Then
                    ev.Name = EventManager.MakeNameUnique(new_name)
                Else
                    ev.Name = new_name
                End If
            Else
                ev.Name = EventManager.MakeNameUnique("")
            End If
        Catch ex As Exception
            ev.Name = EventManager.MakeNameUnique("")
        End Try

        ' A missing group takes the currently selected group. When the selection is "All Groups",
        ' the "Default" group is used instead.
        If Group Is Nothing OrElse String.IsNullOrEmpty(Group.Trim) Then
            If gSelectedGroup <> "All Groups" Then
                Group = gSelectedGroup
            Else
                Group = "Default"
            End If
        End If

        EvGroup = Nothing
        Try
            EvGroup = EventManager.GetEvGroup(Group)
        Catch ex As Exception
            EvGroup = Nothing
        End Try

        ' When the group lookup fails or finds nothing, a new group object is created with a
        ' unique ID.
        If EvGroup Is Nothing Then
            EvGroup = New Classes.EventGroup
            EvGroup.Group = Group
            EvGroup.Ref = EventManager.GetUniqueEvGroupID
        End If

        ' AddGroup is called even for a group that was just found. Any exception it raises is
        ' ignored, so the event is still linked to EvGroup.Ref.
        Try
            EventManager.AddGroup(EvGroup)
        Catch ex As Exception
        End Try

        ev.SetEvGroup = EvGroup.Ref

        If sType Is Nothing Then sType = ""
        ev.sType = sType

        If gNewEventDisabled Then
            ev.Misc_Set(Classes.evMISC.DISABLED)
        Else
            ev.Misc_Clear(Classes.evMISC.DISABLED)
        End If

        ev.evRef = EventManager.GenEvRef

        ' Each defaulted event gets a manual trigger in trigger group 0, stored under key 0 and
        ' tied to the new evRef.
        Dim mt As Classes.EvTrig_MANUAL = New Classes.EvTrig_MANUAL
        mt.evRef = ev.evRef
        mt.TriggerGroupID = 0
        ev.Triggers.Add(mt, 0)
    End Sub

    ''' <summary>
    ''' Scans the 41 slots of gScrActive (indexes 0 to 40) while holding its lock. The pattern "*"
    ''' matches any occupied slot. Otherwise only the file-name parts are compared, trimmed and
    ''' case-insensitive after FixPath. For example, "C:\a\Test.vb" matches an active entry
    ''' "test.vb". A path that raises an exception simply counts as no match for that slot.
    ''' </summary>
    Public Function CheckScriptRunning(ByRef scr As String) As Boolean
        Dim test As String = ""
        Dim check As String = ""

        SyncLock gScrActiveLock
            For n = 0 To 40
                If gScrActive(n) <> "" Then
                    If scr = "*" Then Return True

                    test = gScrActive(n)

                    check = scr
                    Try
                        check = System.IO.Path.GetFileName(check)
                        test = System.IO.Path.GetFileName(test)
                        If FixPath(test.Trim.ToLower) = FixPath(check.Trim.ToLower) Then
                            Return True
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Next
        End SyncLock

        Return False
    End Function

    ''' <summary>
    ''' The method returns Nothing when no remote speech object exists. It returns an empty
    ''' RemoteHost when the lookup finds nothing or throws. Otherwise it returns the element at
    ''' index 1 of the lookup result.
    ''' </summary>
    Public Function GetRemoteHost(host As String) As HomeSeerAPI.RemoteHost
        Dim r As HomeSeerAPI.RemoteHost

        r = New HomeSeerAPI.RemoteHost

        Dim name As String = ""
        Dim ipaddr As String = ""

        Try
            gSpeech.SplitHost(host, name, ipaddr)

            If gSpeech.REMSpeech Is Nothing Then
                Return Nothing
            End If

            Dim rhc = gSpeech.REMSpeech.GetRemoteHost(name, ipaddr)
            If (rhc.Count = 0) Then
                Return r
            End If
            Return CType(rhc(1), HomeSeerAPI.RemoteHost)
        Catch ex As Exception
            Return r
        End Try

    End Function

#Region "Resource File Access"
    ''' <summary>
    ''' Copies an embedded resource to disk. It returns "" on success and an error message on any
    ''' failure. Resource names are looked up with the "Scheduler." prefix added in front.
    ''' </summary>
    Public Function GetResourceToFile(ByVal resname As String, ByVal filename As String) As String
        Dim buffer() As Byte
        Dim s9 As String
        Dim ff As IO.FileStream
        Dim br As IO.BinaryWriter
        Dim ResStream As IO.Stream
        Dim RezAssembly As Assembly

        s9 = ""
        GetResourceToFile = "" 'ok

        ' An existing file is deleted first because the stream is opened with FileMode.CreateNew,
        ' which fails if the file already exists.
        If IO.File.Exists(filename) = True Then
            Try
                IO.File.Delete(filename)
            Catch ex As Exception
                GetResourceToFile = "Deleting file " & filename & ", Error returned is " & ex.Message
                Exit Function
            End Try
        End If

        Try
            ff = New IO.FileStream(FixPath(filename), FileMode.CreateNew)
        Catch ex As DirectoryNotFoundException
            'This occurs because the file or its containing folder doesn't exist (yet).
            s9 = "Cannot create file, the containing folder does not exist: " & filename
            GetResourceToFile = s9
            Exit Function
        Catch ex As Exception
            s9 = "Creating file stream for " & resname & ", Error returned is " & ex.Message
            GetResourceToFile = s9

            Exit Function
        End Try
        br = New System.IO.BinaryWriter(ff)

        RezAssembly = System.Reflection.Assembly.GetExecutingAssembly()

        Try
            ResStream = RezAssembly.GetManifestResourceStream("Scheduler." & resname)
        Catch ex As Exception
            s9 = "Creating resource file stream for " & resname & ", Error returned is " & ex.Message
            GetResourceToFile = s9
            br.Close()
            Exit Function
        End Try
        If ResStream Is Nothing Then
            s9 = "Creating resource file stream for " & resname & ", resource not found"
            GetResourceToFile = s9
            br.Close()
            Exit Function
        End If

        ' The buffer is sized to the whole resource and filled by a single Read call. The bytes
        ' are then written straight to the file stream; the BinaryWriter is only used to close it.
        ReDim buffer(ResStream.Length - 1)
        Try
            ResStream.Read(buffer, 0, ResStream.Length)
        Catch ex As Exception
            s9 = "Reading resource stream from " & resname & ", Error returned is " & ex.Message
            GetResourceToFile = s9
            ResStream.Close()
            br.Close()
            Exit Function
        End Try

        Try
            ff.Write(buffer, 0, buffer.Length)
        Catch ex As Exception
            s9 = "Writing file from stream resource " & resname & ", Error returned is " & ex.Message
            GetResourceToFile = s9
            ResStream.Close()
            br.Close()
            Exit Function
        End Try

        ResStream.Close()
        br.Close()
        ff.Close()

        GetResourceToFile = s9
    End Function

    ''' <summary>
    ''' Loads an embedded resource as text into Data, which is reset to "" first. It returns False
    ''' after logging when the stream cannot be opened, read or decoded. ASCII decoding turns any
    ''' byte above 127 into '?'.
    ''' </summary>
    Public Function GetASCIIResourceToString(ByVal resname As String, ByRef Data As String) As Boolean
        Data = ""
        Dim ResStream As Stream
        Dim RezAssembly As Assembly


        RezAssembly = System.Reflection.Assembly.GetExecutingAssembly()

        Try
            ResStream = RezAssembly.GetManifestResourceStream("Scheduler." & resname)
        Catch ex As Exception
            WriteMon("Error", "Creating resource file stream for " & resname & ", Error returned is " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try

        Dim buffer(ResStream.Length - 1) As Byte

        Try
            ResStream.Read(buffer, 0, ResStream.Length)
        Catch ex As Exception
            WriteMon("Error", "Reading resource stream from " & resname & ", Error returned is " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try

        Try
            Data = Data & System.Text.Encoding.ASCII.GetString(buffer, 0, buffer.Length)
        Catch ex As Exception
            WriteMon("Error", "Writing bytes from stream resource " & resname & ", Error returned is " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try

        Try
            ResStream.Close()
        Catch ex As Exception

        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns the raw bytes of an embedded resource in Data. Data starts as Nothing and is resized
    ''' to the resource length before a single Read call fills it.
    ''' </summary>
    Public Function GetBytesResource(ByVal resname As String, ByRef Data() As Byte) As Boolean
        Data = Nothing
        Dim ResStream As Stream
        Dim RezAssembly As Assembly

        RezAssembly = System.Reflection.Assembly.GetExecutingAssembly()

        Try
            ResStream = RezAssembly.GetManifestResourceStream("Scheduler." & resname)
        Catch ex As Exception
            WriteMon("Error", "Creating resource file stream for " & resname & ", Error returned is " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try

        ReDim Data(ResStream.Length - 1)

        Try
            ResStream.Read(Data, 0, ResStream.Length)
        Catch ex As Exception
            WriteMon("Error", "Reading resource stream from " & resname & ", Error returned is " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try

        Try
            ResStream.Close()
        Catch ex As Exception

        End Try

        Return True
    End Function
#End Region

    ''' <summary>
    ''' Splits a name of the form type_date_name on underscores. Fewer than three parts leave sType
    ''' and sName empty and leave dteDate unchanged. A second part that is not a date gives the
    ''' fixed fallback date. Any parts after the second are joined back with "_". For example,
    ''' "Run_x_a_b" gives sType "Run" and sName "a_b".
    ''' </summary>
    Public Sub GetThreadName(sInput As String, ByRef sType As String, ByRef dteDate As Date, ByRef sName As String)
        Dim sSplit() As String
        Dim i As Integer
        Dim iMax As Integer

        Try
            sType = ""
            sName = ""

            If InStr(sInput, "_") = 0 Then Exit Sub

            sSplit = Split(sInput, "_")
            iMax = UBound(sSplit)

            If iMax < 2 Then Exit Sub

            sType = Convert.ToString(sSplit(0))
            If IsDate(Convert.ToString(sSplit(1))) Then
                dteDate = CDate(Convert.ToString(sSplit(1)))
            Else
                dteDate = New Date(1980, 1, 1)
            End If

            If iMax > 2 Then
                For i = 2 To iMax
                    sName = sName & Convert.ToString(sSplit(i))
                    If i < iMax Then sName = sName & "_"
                Next
            Else
                sName = Convert.ToString(sSplit(2))
            End If

        Catch ex As Exception
            WriteMon("Error", "Error in GetThreadName for " & sInput & ", " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

    End Sub
    ''' <summary>
    ''' Builds a timestamp string with a random number from 0 to 9999 appended. Because of the
    ''' "####" format the suffix is one to four digits wide and is empty when the draw is 0.
    ''' </summary>
    Public Function GTS() As String
        Randomize()
        Return Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & Format(CInt(9999 * Rnd()), "####")
    End Function

    ''' <summary>
    ''' Returns the full text of a script with include lines expanded, or "" when the file is
    ''' missing or any error occurs. The On Error jump below sends every runtime error to the L0
    ''' handler, which logs it.
    ''' </summary>
    Public Function ReadScript(ByRef fname As String, ByRef base As String) As String
        Dim s As String = ""
        Dim tmp As String = ""
        Dim crypt As Boolean
        Dim i As Integer
        Dim Sb As StringBuilder

        On Error GoTo L0

        If File.Exists(FixPath(fname)) = False Then Return ""
        Sb = New StringBuilder

        Dim ext As String = Path.GetExtension(fname).ToUpper
        ' These extensions mark encrypted scripts, which are read as bytes rather than as UTF-8
        ' text.
        If ext = ".VBH" OrElse ext = ".JSH" OrElse ext = ".ASH" OrElse ext = ".VBEN" Then
            crypt = True
        Else
            crypt = False
        End If

        Dim sIn As String = ""


        If crypt Then
            Dim b() As Byte
            b = My.Computer.FileSystem.ReadAllBytes(FixPath(fname))
            sIn = System.Text.Encoding.Unicode.GetChars(b)
            ' The bytes are first decoded as UTF-16. If the result is longer than six characters
            ' and lacks the "HSENC2" prefix, they are decoded again using code page 1252. A
            ' decoded string of six characters or fewer keeps the UTF-16 result.
            If sIn IsNot Nothing AndAlso sIn.Length > 6 AndAlso sIn.StartsWith("HSENC2") = False Then
                'no unicode header found so read in as ascii
                sIn = System.Text.Encoding.GetEncoding(1252).GetChars(b)
            End If

        Else
            sIn = My.Computer.FileSystem.ReadAllText(FixPath(fname), System.Text.Encoding.UTF8)
        End If

        Dim sOut() As String
        If crypt Then

            ' Encrypted content must start with "ENC" or "HSENC2". An "ENC" prefix is removed and
            ' the rest is decrypted with CRYPTO_PW. "HSENC2" content is passed whole with empty
            ' keys.
            If Not (sIn.StartsWith("ENC") Or sIn.StartsWith("HSENC2")) Then
                WriteMon("Error", "Reading script: " & fname & " Script does not appear to be encrypted properly.", "", 0, "HomeSeer", 0, True)
                Return ""
            End If

            If sIn.StartsWith("ENC") Then
                tmp = CryptoAPI.DecryptData(sIn.Substring(3), CRYPTO_PW, "", "")
            Else
                tmp = CryptoAPI.DecryptData(sIn, "", "", "")
            End If

            ' A decrypted result of two characters or fewer is rejected as invalid.
            If Len(tmp) <= 2 Then
                WriteMon("Error", "Reading script: " & fname & " Length of decrypted script is not valid at length of " & Convert.ToString(Len(tmp)), "", 0, "HomeSeer", 0, True)
                Return ""
            End If

            ' Decrypted text is split on CR and stray LF characters are removed. Each line, like
            ' each plain-text line below, goes through ProcScriptInclude, which ends it with CRLF.
            ' So the output always uses CRLF line endings, including after the last line.
            sOut = Split(tmp, vbCr)

            For i = 0 To UBound(sOut)
                s = Replace(sOut(i), vbLf, "")
                Sb.Append(ProcScriptInclude(s, fname, base))
            Next

        Else

            Dim si As String
            Dim sa() As String

            ' Plain files are split on CRLF when they contain any, otherwise on LF alone.
            If sIn.Contains(vbCrLf) Then
                sa = Split(sIn, vbCrLf)
            Else
                sa = Split(sIn, vbLf)
            End If

            Dim M As Integer = UBound(sa)
            For i = 0 To M
                si = sa(i)
                Sb.Append(ProcScriptInclude(si, fname, base))
            Next
        End If

        ' This Return keeps a successful read from falling through into the error handler at L0.
        Return Sb.ToString

L0:
        WriteMon("Error", "Reading script: " & fname & " " & Err.Description, "", 0, "HomeSeer", 0, True)
        Return ""
    End Function

    ''' <summary>
    ''' Lines that do not start with #INCLUDE (any case, at the first character) come back unchanged
    ''' with CRLF added. An include line returns the whole included script through a recursive
    ''' ReadScript call. An include line with no space returns "", so the line is dropped.
    ''' </summary>
    Public Function ProcScriptInclude(ByRef ln As String, ByRef fname As String, ByRef base As String) As String
        Dim ix As Integer
        Dim name As String
        Dim i As Integer
        If InStr(1, UCase(ln), "#INCLUDE") = 1 Then

            ix = InStr(1, ln, " ")
            If ix Then
                name = ln.Substring(ix).Trim
                ' The name is passed through FindReplace twice, with the double-quote character
                ' and an empty replacement, before it is resolved against the including file's
                ' folder.
                name = FindReplace(name, Chr(34), "", 1)
                name = FindReplace(name, Chr(34), "", 1)
                i = Len(fname)
                ' This walks back to the last backslash in the including file's path. The included
                ' name is then resolved against that folder and prefixed with base again unless
                ' the including path already begins with base. For
                ' example, fname "scripts\a.vb" with an include of b.vb reads base &
                ' "scripts\b.vb". With no backslash, i ends at 0 and the name is used alone.
                Do
                    If Mid(fname, i, 1) = "\" Then Exit Do
                    i = i - 1
                Loop While i > 0
                name = Mid(fname, 1, i) & name
                Dim lstr As String = base & name
                If Not String.IsNullOrEmpty(base) AndAlso fname.StartsWith(base, StringComparison.OrdinalIgnoreCase) Then lstr = name
                Return ReadScript(lstr, base)
            Else
                Return ""
            End If
        Else
            Return ln & vbCrLf
        End If

    End Function
    ''' <summary>
    ''' Accepts either a plain number or text of the form group||name||ref. A plain number is
    ''' returned as is. For the three-part form, an event whose group and name match
    ''' (case-insensitive) gives its evRef; otherwise the third part is used. For example,
    ''' "Lights||Porch||12" returns the matching event's reference, or 12 if none matches.
    ''' Non-numeric text and fewer than three parts give 0.
    ''' </summary>
    Friend Function FindRunEventActionReference(ByRef sInput As String) As Integer
        Dim sRef() As String
        Dim dum As EventClass = Nothing
        Dim b As Boolean

        If InStr(sInput, "||") = 0 Then
            If IsNumeric(sInput) Then
                Return CInt(Val(sInput))
            Else
                Return 0
            End If
        End If

        sRef = Split(sInput, "||")

        If UBound(sRef) < 2 Then
            Return 0
        End If

        Dim evl As List(Of EventClass)
        ' If GetEvents throws, the loop tries again. An exception while scanning the list is
        ' ignored and keeps whatever match result was reached so far.
        Do
            Try
                evl = EventManager.GetEvents("All Groups", "All Types")
                Try
                    For Each dum In evl
                        If dum IsNot Nothing AndAlso (dum.EvGroup.Group.ToLower = sRef(0).ToLower And dum.Name.ToLower = sRef(1).ToLower) Then
                            b = True
                            Exit For
                        End If
                    Next
                Catch ex As Exception

                End Try
            Catch ex As Exception
                Continue Do
            End Try
            Exit Do
        Loop

        If b Then
            ' After Exit For, dum still refers to the event that matched.
            Return dum.evRef
        Else
            If IsNumeric(sRef(2)) Then
                Return CInt(Val(sRef(2)))
            Else
                Return 0
            End If
        End If

    End Function
    ''' <summary>
    ''' Leaves letters, digits and the characters @ * + - . / _ unchanged and turns every other
    ''' character into % followed by its hex code. Codes with a single hex digit get a leading zero,
    ''' so a tab becomes "%09" and a space "%20". Null input throws on Length, which is caught and
    ''' logged, and "" is returned.
    ''' </summary>
    Public Function Escape(strInput As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer, k As Integer

        Try
            For i = 0 To strInput.Length - 1
                k = Asc(strInput.Substring(i, 1))
                Select Case k
                    Case 65 To 90       'A to Z
                        sb.Append(strInput.Substring(i, 1))
                    Case 97 To 122      'a to z
                        sb.Append(strInput.Substring(i, 1))
                    Case 48 To 57       '0 to 9
                        sb.Append(strInput.Substring(i, 1))
                    Case 64             '@
                        sb.Append(strInput.Substring(i, 1))
                    Case 42 To 43       '* to +
                        sb.Append(strInput.Substring(i, 1))
                    Case 45 To 47       '- to /
                        sb.Append(strInput.Substring(i, 1))
                    Case 95             '_
                        sb.Append(strInput.Substring(i, 1))
                    Case Else
                        If (k.ToString("X").Length = 1) Then
                            sb.Append("%0" + Hex(k).ToString())
                        Else
                            sb.Append("%" + Hex(k).ToString())
                        End If
                End Select
            Next
        Catch ex As Exception
            WriteMon("Error", "Error escaping text, " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Splits a number of seconds into days, hours, minutes and seconds, each carried only when it
    ''' exceeds its limit. For example, 90061 gives 1501 minutes and 1 second, then 25 hours and 1
    ''' minute, then 1 day and 1 hour. Zero or negative input is returned entirely in iSeconds.
    ''' </summary>
    Public Function ConvertDHMS(inSeconds As Integer) As clsDHMS
        Dim s As Integer
        Dim m As Integer
        Dim h As Integer
        Dim d As Integer

        Dim r As clsDHMS = New clsDHMS


        On Error Resume Next

        s = inSeconds

        If s > 59 Then
            m = s \ 60
            s = s Mod 60

        End If
        If m > 59 Then
            h = m \ 60
            m = m Mod 60
        End If
        If h > 23 Then
            d = h \ 24
            h = h Mod 24
        End If

        r.iDays = d
        r.iHours = h
        r.iMinutes = m
        r.iSeconds = s

        Return r
    End Function
End Module
