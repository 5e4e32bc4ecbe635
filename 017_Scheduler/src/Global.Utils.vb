' Shared helpers for a scheduler built on a device and event API: display names for devices,
' device lookup by address or code, small string edits, text file reading, startup logging and
' database size checks. Devices are found either directly in the DeviceListSync collection, keyed
' by "K" plus the reference number, or by walking an enumerator from DV_Request until Finished.
' The name builders depend on the module-level flags bUseLocation2 and bLocationFirst. Several
' routines report failures through WriteMon and return an empty or default value instead of
' throwing. WriteStartupLog rotates the previous log once, on the first call made while
' gStartupLog is True.
Option Strict Off
Option Explicit On

Imports System.Management
Imports Scheduler.Classes
Imports Scheduler.AlvoTra
Imports HomeSeerAPI


Partial Module Global_Utils

    ''' <summary>
    ''' Builds a display name from the device's location fields, optionally its parent's name, and
    ''' its own name. The root name is added only when include_root is set, the device is a child
    ''' and it has exactly one associated device; otherwise that part stays blank. Returns "" for
    ''' Nothing.
    ''' </summary>
    Function DeviceName(ByRef dv As DeviceClass, Optional ByVal include_root As Boolean = False) As String
        'Returns the Name of a Device
        Dim tst As String
        Dim AssociatedDevice As String
        Dim g As DeviceClass

        If dv Is Nothing Then
            Return ""
        End If


        tst = ""
        AssociatedDevice = ""
        ' Null location and name fields are replaced on the device object itself with empty
        ' strings, so the concatenations below never see Nothing and later readers of this device
        ' see "" too.
        If dv.HSLocation Is Nothing Then dv.HSLocation = ""
        If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""
        If dv.HSName Is Nothing Then dv.HSName = ""


        If include_root AndAlso _
            dv.HSRelationship = Enums.eRelationship.Child AndAlso _
            dv.HSAssociatedDevices IsNot Nothing AndAlso _
            dv.HSAssociatedDevices.Count = 1 Then
            g = GetDeviceByRef(dv.HSAssociatedDevices(0))
            If Not g Is Nothing Then AssociatedDevice = g.HSName
        End If


        ' The second clause can only be true when bUseLocation2 already is, so Location2 is
        ' included whenever that flag is set; an empty Location2 just leaves a double space that
        ' is collapsed below. With Location "Kitchen", Location2 "Floor1" and name "Lamp",
        ' bLocationFirst gives "Kitchen Floor1 Lamp", otherwise "Floor1 Kitchen Lamp".
        If (bUseLocation2 Or (bUseLocation2 And dv.HSLocation2 <> "")) Then
            If bLocationFirst Then
                tst = dv.HSLocation & " " & dv.HSLocation2 & " " & AssociatedDevice & " " & dv.HSName
            Else
                tst = dv.HSLocation2 & " " & dv.HSLocation & " " & AssociatedDevice & " " & dv.HSName
            End If
        Else
            tst = dv.HSLocation & " " & AssociatedDevice & " " & dv.HSName
        End If
        ' Empty parts leave runs of spaces that are collapsed until none are doubled, e.g. "Kitchen" & " " &
        ' "" & " " & "Lamp" gives "Kitchen Lamp".
        Do While InStr(tst, "  ") > 0
            tst = Replace(tst, "  ", " ")
        Loop
        Return tst
    End Function

    ''' <summary>
    ''' Same name layout as the overload above but found by reference number: below 1 gives "", an
    ''' unknown reference gives "(Not Found=N)". For any child device it takes the first associated
    ''' device's name without the single-parent check; if that list is empty or the lookup fails,
    ''' the exception is swallowed and the root part stays blank.
    ''' </summary>
    Function DeviceName(ByRef dvRef As Integer) As String 'returns the name beased on the dv reference number
        Dim tst As String
        Dim dv As DeviceClass = Nothing
        Dim AssociatedDevice As String = ""

        If dvRef < 1 Then
            Return ""
        End If

        Try
            ' The device collection is keyed by "K" followed by the reference, so reference 42 is
            ' looked up as "K42"; a missing key is caught and treated as not found.
            dv = DeviceListSync("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then
            Return "(Not Found=" & dvRef.ToString & ")"
        End If

        If dv.HSRelationship = Enums.eRelationship.Child Then
            Try
                AssociatedDevice = GetDeviceByRef(dv.HSAssociatedDevices(0)).HSName
            Catch ex As Exception

            End Try
        End If



        tst = ""
        If dv.HSLocation Is Nothing Then dv.HSLocation = ""
        If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""
        If dv.HSName Is Nothing Then dv.HSName = ""
        If bUseLocation2 Then
            If bLocationFirst Then
                tst = dv.HSLocation & " " & dv.HSLocation2 & " " & AssociatedDevice & " " & dv.HSName
            Else
                tst = dv.HSLocation2 & " " & dv.HSLocation & " " & AssociatedDevice & " " & dv.HSName
            End If
        Else
            tst = dv.HSLocation & " " & AssociatedDevice & " " & dv.HSName
        End If
        Do While InStr(tst, "  ") > 0
            tst = Replace(tst, "  ", " ")
        Loop
        Return tst
    End Function

    ''' <summary>
    ''' Returns "" for Nothing; otherwise whatever HSAddress holds, which may itself be Nothing.
    ''' </summary>
    Function DeviceAddress(ByRef dv As DeviceClass) As String
        'Returns the Address of the Device
        If dv Is Nothing Then Return ""
        DeviceAddress = dv.HSAddress
    End Function

    ''' <summary>
    ''' Linear scan over the devices using a fresh enumerator, returning the first whose trimmed
    ''' address matches Addr case-insensitively, so " a1 " finds a device with address "A1". Devices
    ''' with blank addresses are skipped; with duplicate addresses the one enumerated first wins.
    ''' Nothing is returned for an empty list, blank input, a missing enumerator or any exception,
    ''' the last two being logged.
    ''' </summary>
    Public Function GetDeviceByAddress(ByVal Addr As String) As DeviceClass
        Dim enm As clsDeviceEnumeration
        Dim dv As DeviceClass = Nothing

        If DeviceListSync Is Nothing Then Return Nothing
        If DeviceListSync.Count < 1 Then Return Nothing
        If Addr Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(Addr.Trim) Then Return Nothing

        enm = DV_Request(DeviceList_Request.Get_Enumerator, "")

        If enm Is Nothing Then
            WriteMon("Error", "GetDeviceByAddress failed to get a device enumerator.", "#FF0000", 0, "Global/GetDeviceByAddress", 0, True)
            Return Nothing
        End If

        Try

            Do While (enm.Finished = False)
                dv = enm.GetNext

                If dv Is Nothing Then Continue Do
                If dv.HSAddress Is Nothing Then Continue Do
                If String.IsNullOrEmpty(dv.HSAddress.Trim) Then Continue Do

                If dv.HSAddress.Trim.ToLower = Addr.Trim.ToLower Then
                    Return dv
                End If


            Loop
            Return Nothing
        Catch ex As Exception
            WriteMon("Error", "GetDeviceByAddress exception: " & ex.Message, "#FF0000", 0, "Global/GetDeviceByAddress", 0, True)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Same scan as GetDeviceByAddress but comparing HSCode, trimmed and case-insensitive; the
    ''' first match wins and failures return Nothing.
    ''' </summary>
    Public Function GetDeviceByCode(ByVal Code As String) As DeviceClass
        Dim enm As clsDeviceEnumeration
        Dim dv As DeviceClass = Nothing

        If DeviceListSync Is Nothing Then Return Nothing
        If DeviceListSync.Count < 1 Then Return Nothing
        If Code Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(Code.Trim) Then Return Nothing

        enm = DV_Request(DeviceList_Request.Get_Enumerator, "")

        If enm Is Nothing Then
            WriteMon("Error", "GetDeviceByCode failed to get a device enumerator.", "#FF0000", 0, "Global/GetDeviceByCode", 0, True)
            Return Nothing
        End If

        Try

            Do While (enm.Finished = False)
                dv = enm.GetNext

                If dv Is Nothing Then Continue Do
                If dv.HSCode Is Nothing Then Continue Do
                If String.IsNullOrEmpty(dv.HSCode.Trim) Then Continue Do

                If dv.HSCode.Trim.ToLower = Code.Trim.ToLower Then
                    Return dv
                End If


            Loop
            Return Nothing
        Catch ex As Exception
            WriteMon("Error", "GetDeviceByCode exception: " & ex.Message, "#FF0000", 0, "Global/GetDeviceByCode", 0, True)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Replaces only the first case-insensitive occurrence of SearchFor at or after the 1-based
    ''' StartAt, keeping the original casing of the rest. For "AB:CD" and ":" the match is at 3,
    ''' giving "AB" &amp; ReplaceWith &amp; the last 2 characters "CD". If nothing matches,
    ''' SearchLine is returned unchanged.
    ''' </summary>
    Function FindReplace(ByVal SearchLine As String, ByVal SearchFor As String, ByVal ReplaceWith As String, Optional ByVal StartAt As Integer = 1) As String
        'Searches the string and replaces the first match
        Dim st As String, place As Integer
        st = ""
        place = InStr(StartAt, SearchLine.ToUpper, SearchFor.ToUpper)
        st = SearchLine
        If place <> 0 Then
            st = ""
            If place > 1 Then st = Left(SearchLine, place - 1)
            st = st & ReplaceWith
            ' The tail is only taken when characters remain after the match; a match ending at the
            ' final character adds nothing more.
            If (place + SearchFor.Length - 1) < SearchLine.Length Then st = st & Right(SearchLine, SearchLine.Length - place - SearchFor.Length + 1)
        End If
        FindReplace = st
    End Function

    ''' <summary>
    ''' Fills a 255-character NUL buffer through gethostname and returns the text before the first
    ''' pair of NULs. If no pair is found, iPos is 0, the Mid call raises an error that On Error
    ''' Resume Next skips, and "" is returned.
    ''' </summary>
    Function GetMachineName() As String
        Dim p_Host As String = ""
        Dim lHostName As String = ""
        Dim iPos As Integer
        Dim sHost As String = ""
        'get the host name
        On Error Resume Next
        sHost = New String(Chr(0), 2)
        p_Host = New String(Chr(0), 255)
        gethostname(p_Host, CShort(255))
        iPos = InStr(1, p_Host, sHost)
        lHostName = Mid$(p_Host, 1, iPos - 1)
        Return lHostName
    End Function


    ''' <summary>
    ''' Turns every space into an underscore, one at a time from the left, so "a b c" becomes
    ''' "a_b_c"; the length never changes.
    ''' </summary>
    Function RemoveSpaces(ByVal st As String) As String
        'Removes spaces from a string
        Dim f As Integer
        f = 0
        Do
            f = InStr(1, st, " ")
            If f > 0 Then Mid(st, f, 1) = "_"
        Loop Until f = 0
        RemoveSpaces = st
    End Function


    ''' <summary>
    ''' Turns every comma into a period, so "1,5" becomes "1.5"; the string length never changes.
    ''' </summary>
    Function RemoveCommas(ByVal st As String) As String
        'Removes Commas from a string
        Dim f As Integer
        f = 0
        Do
            f = InStr(1, st, ",")
            If f > 0 Then Mid(st, f, 1) = "."
        Loop Until f = 0
        RemoveCommas = st
    End Function

    ''' <summary>
    ''' Deletes every colon by calling FindReplace on the first one until none remain, so "12:30:00"
    ''' becomes "123000".
    ''' </summary>
    Function RemoveColons(ByVal st As String) As String
        Do
            If InStr(1, st, ":") = 0 Then Exit Do
            st = FindReplace(st, ":", "", 1)
        Loop
        Return st
    End Function

    ''' <summary>
    ''' First pass, for a positive dvRef: every event whose name contains "(delayed action)" and
    ''' that has a device action referencing dvRef is deleted from the database and from
    ''' EventManager. Second pass, only when ev_name is not empty: every event whose name contains
    ''' both ev_name and "(delayed event)" is deleted the same way. In both passes matches are
    ''' gathered into evcol first and deleted after the scan.
    ''' </summary>
    Sub RemoveDelayedTimer(ByVal dvRef As Integer, ByRef ev_name As String)
        'Checks the events and removes any that have a delayed action left
        'in the list, replacing it with the latest
        'if this device is tied to a child, just get the delayed events for the root device
        Dim dv As DeviceClass = Nothing
        Dim act As EvAct_BASE
        Dim dev_act As EvACT_DEVICE
        Dim e As EventClass

        Dim evcol As New Collection
        Dim st As String = ""

        Dim evs As List(Of EventClass)
        Dim ex As Exception
        Dim retried As Boolean = False

        Try
            ' The device lookup only supplies the label used in the monitor messages; a missing
            ' device still lets removal go ahead with "(Ref=N)" as the label.
            dv = DeviceListSync("K" & dvRef.ToString)
        Catch ex
            dv = Nothing
        End Try

        If dv IsNot Nothing Then
            st = DeviceName(dv, False)
        Else
            st = "(Ref=" & dvRef.ToString & ")"
            dv = Nothing
        End If

        If dvRef > 0 Then

            'check for device actions
            Do
                Try

                    evs = EventManager.GetEvents("All Groups", "All Types")

                    For Each e In evs
                        If e Is Nothing Then Continue For
                        If InStr(e.Name.ToLower, "(delayed action)") <= 0 Then Continue For 'don't bother with evs that aren't (delayed action)
                        If e.Actions Is Nothing Then Continue For
                        If e.Actions.Count <= 0 Then Continue For
                        ' The Exit For below stops at the first matching action, so each event is
                        ' added to evcol only once.
                        For Each act In e.Actions.GetAll

                            If act.Action_Type = ACTION_TYPE.ACTION_DEVICE Then
                                dev_act = Nothing
                                Try
                                    ' With Option Strict Off this is an implicit cast; an action
                                    ' object that is not an EvACT_DEVICE raises an exception here
                                    ' and is treated as no match.
                                    dev_act = act
                                Catch ex2 As Exception
                                    dev_act = Nothing
                                End Try

                                If dev_act IsNot Nothing Then
                                    'found one, we may delete it now
                                    If dev_act.DVRefsContain(dvRef) Then
                                        'found a reference to our device
                                        evcol.Add(e)
                                        Exit For
                                    End If

                                End If

                            End If

                        Next
                    Next
                Catch ex2 As Exception
                    ' Any exception during the scan throws away the partial list and restarts the
                    ' whole scan once; a second exception leaves the loop with an empty list.
                    evcol = New Collection
                    If retried Then Exit Do
                    retried = True
                    Continue Do
                End Try
                Exit Do
            Loop

            If evcol.Count > 0 Then
                For Each e In evcol
                    ' Each event is removed from the stored configuration before it is dropped
                    ' from EventManager.
                    Database_Utils.DoDBConfigItem(DBDoWhat.DeleteEvent, Nothing, e.evRef)
                    EventManager.RemoveEvent(e.evRef)
                    WriteMon("Event", "Delayed Device Action Removed For: " & st, "", 0, "HomeSeer", 0, True)
                Next
                evcol = Nothing
                evcol = New Collection
            End If
        End If

        ' The second pass runs even when dvRef is 0 or negative, as long as a name is given.
        If ev_name = "" Then Exit Sub
        'now check for delayed trigger events, like light_logic delayed off triggers
        evs = EventManager.GetEvents("All Groups", "All Types")
        ' Unlike the first pass, this scan has no try or retry, so an exception here reaches the
        ' caller.
        For Each e In evs
            If e Is Nothing Then Continue For
            ' Both tests are case-insensitive substring checks, so ev_name "porch" also matches an
            ' event named "Back Porch Light (Delayed Event)".
            If InStr(e.Name.ToLower, ev_name.Trim.ToLower) > 0 And InStr(e.Name.ToLower, "(delayed event)") > 0 Then
                evcol.Add(e)
            End If
        Next
        If evcol.Count > 0 Then
            For Each e In evcol
                Database_Utils.DoDBConfigItem(DBDoWhat.DeleteEvent, Nothing, e.evRef)
                EventManager.RemoveEvent(e.evRef)
                WriteMon("Event", "Delayed Trigger Event Removed: " & e.Name, "", 0, "HomeSeer", 0, True)

            Next
        End If

    End Sub

    ''' <summary>
    ''' Accepts exactly one letter A through Z after trimming, in either case, so " b " is valid
    ''' while "AB" and "1" are not.
    ''' </summary>
    Function CheckValidHC(ByVal hc As String) As Boolean
        'checks to see if a house code is valid for cynorel
        Dim r As Integer
        If hc Is Nothing Then Return False
        If hc.Trim = "" Then Return False
        If Len(hc.Trim) > 1 Then Return False
        Try
            r = Asc(hc.Trim.ToUpper)
            If r >= Asc("A") And r < (Asc("Z") + 1) Then Return True
        Catch ex As Exception
            Return False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Val reads the leading number, so "12abc" counts as 12 and is valid, while "0", "1000" and
    ''' "abc" are not. The Double from Val is rounded into the Integer, so "0.6" becomes 1 and
    ''' passes.
    ''' </summary>
    Function CheckValidDC(ByVal dc As String) As Boolean
        'checks to see if a dc is a valid device code
        Dim r As Integer

        If dc = "" Then Return False
        r = Val(dc)
        If r >= 1 And r <= 999 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' On Error Resume Next makes a missing key, or any other failure in the lookup, leave dv as
    ''' Nothing so the result is False. An empty device list returns False without a lookup.
    ''' </summary>
    Function DeviceExists(ByVal ref As Integer) As Boolean
        'checks to see if a device exists
        Dim dv As DeviceClass = Nothing
        On Error Resume Next

        If DeviceListSync.Count = 0 Then Return False
        dv = Nothing

        dv = DeviceListSync("K" & ref.ToString)
        If dv Is Nothing Then
            DeviceExists = False
        Else
            DeviceExists = True
        End If
        Exit Function

    End Function

    ''' <summary>
    ''' Wraps the two-argument DeviceName without the root name, turning any exception into "".
    ''' </summary>
    Public Function GetDeviceNameLocation(ByRef dv As DeviceClass) As String
        Dim ret As String = ""
        Try
            ret = DeviceName(dv, False)
        Catch ex As Exception
            ret = ""
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' If the lookup throws, the error is logged and the function ends without a Return, which
    ''' yields the default False.
    ''' </summary>
    Function EventExists(ByVal Name As String) As Boolean
        Try
            If EventManager.GetEvent(Name) Is Nothing Then
                Return False
            End If
            Return True
        Catch ex As Exception
            WriteMon("Error", "GU_EventExists error, " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

    End Function

    ''' <summary>
    ''' Defaults to True, so a Nothing event or an exception from MiscCheck still means the event is
    ''' logged; only the EVNO_LOG misc flag turns logging off.
    ''' </summary>
    Function EvLog(ByRef ev As EventClass) As Boolean
        'returns true if this event should be logged
        EvLog = True
        Try
            If Not ev Is Nothing Then
                If ev.MiscCheck(evMISC.EVNO_LOG) Then
                    EvLog = False
                    Exit Function
                End If
                EvLog = True
            End If
        Catch
        End Try
    End Function

    ''' <summary>
    ''' The path passes through FixPath first; a missing file gives "" rather than an error, while
    ''' read errors propagate to the caller.
    ''' </summary>
    Public Function GetFile(ByVal fname As String) As String
        ' This function returns the contents of a text file.
        ' this opens a text file and returns the string
        Dim tr As IO.StreamReader
        Dim lines As String
        Dim fn As String
        fn = FixPath(fname)
        If Not System.IO.File.Exists(fn) Then
            Return ""
        End If
        tr = New IO.StreamReader(fn)
        lines = tr.ReadToEnd
        tr.Close()
        Return lines
    End Function

    ''' <summary>
    ''' Returns 0 for a blank name, a missing file or any error, so callers cannot tell those apart
    ''' from an empty file.
    ''' </summary>
    Function GetFileSize(ByVal filename As String) As Int64
        If filename Is Nothing Then Return 0
        If String.IsNullOrEmpty(filename.Trim) Then Return 0
        If Not System.IO.File.Exists(filename) Then Return 0

        Try
            Dim fInfo As New System.IO.FileInfo(filename)
            Return fInfo.Length
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Reads a file, by default relative to gExePath\html, and returns its lines rebuilt with vbLf
    ''' or, when UseCrLf is set, vbCrLf after every line, including the last. Script files with
    ''' extensions .VBH, .JSH, .ASH or .VBEN must carry an ENC or HSENC2 prefix and are decrypted
    ''' first; other files are split on CR LF pairs. ErrorCode becomes 200 on success and 404 on an
    ''' exception; early returns of "" leave ErrorCode as it was.
    ''' </summary>
    Function TextFileToString(ByVal fname As String, ByVal absolute As Boolean, ByRef ErrorCode As Integer, Optional ByVal UseCrLf As Boolean = False) As String
        'reads a text file and returns the string
        '
        Dim v As String = ""
        Dim n As Integer
        Dim SA As clsString
        Dim s As String = ""
        Dim l As String = ""
        Dim isVBAObfFile As Boolean
        SA = New clsString
        Try

            v = IIf(absolute, fname, gExePath & "\html\" & fname)
            If Not System.IO.File.Exists(FixPath(v)) Then Return ""

            'get the extension of this file, check for an encrypted script file
            Dim ext As String = System.IO.Path.GetExtension(FixPath(v)).ToUpper
            Select Case ext
                Case ".VBH", ".JSH", ".ASH", ".VBEN"
                    isVBAObfFile = True
                Case Else
                    isVBAObfFile = False
            End Select
            Dim result As String = ""

            If isVBAObfFile Then
                'if we are here then we are dealing with a scripting file that is encrypted and requires special treatment
                Dim content As Byte() = My.Computer.FileSystem.ReadAllBytes(FixPath(v))
                ' Script bytes are first decoded as UTF-16; text longer than 6 characters that
                ' does not then start with HSENC2 is decoded again as code page 1252, and the ENC
                ' check below runs on that text.
                result = System.Text.Encoding.Unicode.GetChars(content)

                If Not result Is Nothing Then
                    'check for old encoding, if this is an old file try reading it with a different encode
                    If result.Length > 6 Then
                        If Not result.StartsWith("HSENC2") Then
                            result = System.Text.Encoding.GetEncoding(1252).GetChars(content)
                        End If
                    End If
                End If


            Else
                result = My.Computer.FileSystem.ReadAllText(FixPath(v), System.Text.Encoding.Default)
            End If
            If isVBAObfFile Then
                If result.StartsWith("ENC") Or result.StartsWith("HSENC2") Then
                    Dim lines() As String
                    Dim s2 As String
                    'this is an encrypted vb script file, we will decrypt it then break it into a string array
                    'then read those lines into our string class
                    If result.StartsWith("ENC") Then
                        ' An ENC prefix is cut off and the rest decrypted with CRYPTO_PW; an
                        ' HSENC2 file is passed whole with an empty password.
                        l = CryptoAPI.DecryptData(result.Substring(3), CRYPTO_PW, "", "")
                    Else
                        l = CryptoAPI.DecryptData(result, "", "", "")
                    End If

                    ' Decrypted text of 2 characters or fewer is rejected and logged, returning
                    ' "".
                    If Len(l) > 2 Then
                        ' Lines are split on CR and any LF is stripped, so CR LF and bare CR
                        ' endings both give single lines; text using only LF stays one line with
                        ' its LFs removed.
                        lines = Split(l, vbCr)
                        For n = 0 To UBound(lines)
                            s2 = Replace(lines(n), vbLf, "")   'just in case our original file had character 10 line terminators
                            If UseCrLf Then
                                SA.Add(s2 & vbCrLf)
                            Else
                                SA.Add(s2 & vbLf)
                            End If
                        Next
                    Else
                        WriteMon("Error", "Reading script: " & fname & " Length of decrypted script is not valid at length of " & Convert.ToString(Len(l)), "", 0, "HomeSeer", 0, True)
                        Return ""
                    End If
                Else
                    'this is some script file which is NOT encrypted... must have gotten mixed up or someone messed with our settings file
                    WriteMon("Error", "Reading script: " & fname & " Script does not appear to be encrypted properly.", "", 0, "HomeSeer", 0, True)
                    Return ""
                End If
            Else
                Dim lines() As String
                'this is not a vb script file, just read the contents into our string class
                'since this may or not be encrypted like webpages and such
                lines = Split(result, vbNewLine)
                For n = 0 To UBound(lines)
                    If UseCrLf Then
                        SA.Add(lines(n) & vbCrLf)
                    Else
                        SA.Add(lines(n) & vbLf)
                    End If

                Next
            End If
            ErrorCode = 200

            Return SA.value

        Catch ex As Exception
            If gWebSvrLogErrorsEnabled Then WriteMon("Web Server Error 404-1", "Cannot serve file: " & v, "", 0, "HomeSeer", 0, True)
            ErrorCode = 404
            ' On failure the function's value is a minimal HTTP-style response with headers and an
            ' HTML body naming the file and Err.Description.
            s = "HTTP/1.1 404 OK" & vbCrLf
            s = s & "Server: HomeSeer" & vbCrLf & vbCrLf
            s = s & "<HTML>" & "<BR>" & "<i>HomeSeer internal error</i><br>" & Err.Description & " File: " & fname & "</HTML>" & vbCrLf
            TextFileToString = s
            Exit Function

        End Try

    End Function


    ''' <summary>
    ''' Appends txt as-is, with no line break added, to Logs\Startup.log under gExePath. On the
    ''' first call, while gStartupLog is True, the flag is cleared and an existing Startup.log is
    ''' moved to Previous_Startup.log, replacing any older copy; if the move fails the current file
    ''' is deleted instead, so the run starts a fresh log unless both steps fail.
    ''' </summary>
    Sub WriteStartupLog(ByVal txt As String)
        Dim fname As String

        fname = gExePath & "\Logs\Startup.log"

        If gStartupLog = True Then
            gStartupLog = False
            If System.IO.File.Exists(FixPath(fname)) Then
                Try
                    If System.IO.File.Exists(FixPath(gExePath & "\Logs\Previous_Startup.log")) Then System.IO.File.Delete(FixPath(gExePath & "\Logs\Previous_Startup.log"))
                    System.IO.File.Move(FixPath(fname), FixPath(gExePath & "\Logs\Previous_Startup.log"))
                Catch ex As Exception

                End Try
                If System.IO.File.Exists(FixPath(fname)) Then
                    Try
                        System.IO.File.Delete(FixPath(fname))
                    Catch ex2 As Exception

                    End Try

                End If
            End If
        End If
        ' Only the append is serialized on loglock; the one-time rotation above runs outside it. A
        ' failed append sets gLogEnabled to False and reports through WriteMon.
        SyncLock loglock

            Try

                Dim tw As IO.StreamWriter = IO.File.AppendText(FixPath(fname))
                tw.Write(txt)
                tw.Close()
            Catch ex As Exception
                gLogEnabled = False
                WriteMon("Error", "Unable to access startup log file (Startup.log): " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Does nothing when the energy database object or its file is missing; a False result from the
    ''' vacuum is logged as a warning and exceptions are discarded.
    ''' </summary>
    Friend Sub VacuumEnergyDB()
        Try
            If HSDBEnergy Is Nothing Then Exit Sub
            If Not System.IO.File.Exists(HSDBEnergy.GetDB) Then Exit Sub

            If HSDBEnergy.VacuumEnergyDB = False Then
                WriteMon("Warning", "Maintenance (Vacuum) on the Energy database failed.", "", 0, "HomeSeer", 0, True)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A gLogSizeMB of 0 disables pruning. The file size is converted at 1048576 bytes per megabyte
    ''' and compared with the limit, so 157286400 bytes is 150 MB and needs pruning under a 100 MB
    ''' limit but not under 150. A zero size from GetFileSize means no pruning; an exception means
    ''' prune.
    ''' </summary>
    Friend Function DBLogNeedsPrune() As Boolean
        Dim sz As Long
        Dim mbsz As Double

        Try
            If gLogSizeMB = 0 Then Return False
            sz = GetFileSize(HSDBLog.GetDB)
            If sz < 1 Then Return False
            mbsz = sz / CLng(1048576)
            If mbsz <= gLogSizeMB Then Return False
        Catch ex As Exception
            Return True
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Same size test as DBLogNeedsPrune against gEnergySizeMB, but it first returns False when the
    ''' energy database object or its file is missing.
    ''' </summary>
    Friend Function DBEnergyNeedsPrune() As Boolean
        Dim sz As Long
        Dim mbsz As Double

        If HSDBEnergy Is Nothing Then Return False
        If Not System.IO.File.Exists(HSDBEnergy.GetDB) Then Return False
        If gEnergySizeMB = 0 Then Return False

        Try
            sz = GetFileSize(HSDBEnergy.GetDB)
            If sz < 1 Then Return False
            mbsz = sz / CLng(1048576)
            If mbsz <= gEnergySizeMB Then Return False
        Catch ex As Exception
            Return True
        End Try
        Return True
    End Function


End Module
