' Registers and maintains a fixed set of 74 readout devices with the host (hs) under the interface
' name IFACE_NAME. InitHW runs the setup when the host is new enough: InitDevices calls
' EnumerateDevices to gather the house-code letters of devices already tagged with this interface
' into colBaseCodes. It then calls CreateDevices, which builds the full set only when that
' collection is empty. CreateDevices asks GetDeviceCode for a free letter-and-unit start, confirms
' that 74 consecutive unit codes are unused, then calls CreateADevice for each reading in a fixed
' order. gBaseCode is shared across these calls, and RemoveAllPluginDevices deletes every device
' carrying the interface name.
Option Explicit On

Imports Scheduler

Module Module1
    ''' <summary>
    ''' Host application object. Every method in this module calls through it, so it must be
    ''' assigned before InitHW or any other method here runs.
    ''' </summary>
    Public hs As Scheduler.hsapplication
    Public WebLink1 As clsWebLink1
    ''' <summary>
    ''' Used in three ways. It is the interface tag that EnumerateDevices and RemoveAllPluginDevices
    ''' match against each device's trimmed interface value. It is the location and type string that
    ''' CreateADevice stamps on each device. It is also the prefix of the names CreateDevices uses
    ''' to look devices up. Devices created under an earlier value no longer match once this
    ''' changes.
    ''' </summary>
    Public IFACE_NAME As String = "tenHsEcm12xx"
    ' Normally 5. If you have issues, 30 works well for many people.
    Public gTimerInterval As Integer = 5

    ''' <summary>
    ''' Distinct house-code letters of this interface's devices, filled by EnumerateDevices, with
    ''' each key equal to its value, trimmed and upper-cased. Because the list is sorted, index 0 is
    ''' the alphabetically first letter, which InitDevices and GetDeviceCode take as the default.
    ''' GetDeviceCode removes entries as it exhausts them, and CreateDevices treats a non-empty list
    ''' as proof that devices already exist.
    ''' </summary>
    Public colBaseCodes As New SortedList

    ''' <summary>
    ''' InitHW checks these three flags. If any of them is already True, it returns an empty string
    ''' at once and does no device setup.
    ''' </summary>
    Public gX10Enabled As Boolean
    Public gIREnabled As Boolean
    Public gIOEnabled As Boolean

    ''' <summary>
    ''' Plugin callback object. GetDeviceCode calls its GetNextFreeIOCode when no letter has a free
    ''' unit, and turns the returned number into a letter with Chr.
    ''' </summary>
    Public callback As Scheduler.clsHSPI

    'For 1 hsecm12xx only
    Public gBaseCode As String

    'Device default Ch 1, 2
    Friend Ch1 As String
    ''' <summary>
    ''' CreateDevices reads each of these name strings twice per device: once as the name handed to
    ''' CreateADevice, and once inside the lookup name IFACE_NAME &amp; " " &amp; name used by the
    ''' status and value calls.
    ''' </summary>
    Friend Ch2 As String

    'Optional additional devices
    Friend Aux1 As String
    Friend Aux2 As String
    Friend Aux3 As String
    Friend Aux4 As String
    Friend Aux5 As String

    'Additional devices
    Friend Ch3 As String
    Friend Ch4 As String
    Friend Aux6 As String
    Friend Aux7 As String
    Friend Aux8 As String
    Friend Aux9 As String
    Friend Aux10 As String

    'Additional devices
    Friend Ch5 As String
    Friend Ch6 As String
    Friend Aux11 As String
    Friend Aux12 As String
    Friend Aux13 As String
    Friend Aux14 As String
    Friend Aux15 As String

    Public IRLearnLoc As Short = -1

    ''' <summary>
    ''' Selects the creation calls in CreateADevice, which takes the Short-ref path below 3. As a
    ''' Short it starts at 0, so that path is used until this field is given a larger value.
    ''' </summary>
    Public InterfaceVersion As Short

    Public Const MAX_IO_CODES As Short = 16
    Public Const MAX_DEVICE_CODES As Short = 64
    Public Const MAX_HOUSE_CODES As Short = 28
    '
    ' X10 Commands (Hspi_type)
    '
    Public Const ALL_UNITS_OFF As Short = 0
    Public Const ALL_LIGHTS_ON As Short = 1
    Public Const UON As Short = 2
    Public Const UOFF As Short = 3
    Public Const UDIM As Short = 4
    Public Const UBRIGHT As Short = 5
    Public Const ALL_LIGHTS_OFF As Short = 6
    Public Const EXTENDED_CODE As Short = 7
    Public Const HAIL_REQUEST As Short = 8
    Public Const HAIL_ACK As Short = 9
    Public Const PRESET_DIM_1 As Short = 10
    Public Const PRESET_DIM_2 As Short = 11
    Public Const X_DATA_XFER As Short = 12
    Public Const STATUS_ON As Short = 13
    Public Const STATUS_OFF As Short = 14
    Public Const STATUS_REQUEST As Short = 15
    Public Const DIM_TO_OFF As Short = 16
    Public Const NO_X10 As Short = 17
    Public Const X10_ANY As Short = 18
    Public Const VALUE_SET As Short = 19

    '
    ' X10 IO Types (IOType)
    '
    Public Const IOTYPE_INPUT As Short = 0
    Public Const IOTYPE_OUTPUT As Short = 1
    Public Const IOTYPE_ANALOG_INPUT As Short = 2
    Public Const IOTYPE_VARIABLE As Short = 3
    ''' <summary>
    ''' IOTYPE_CONTROL (4) is the value CreateADevice writes, as a literal, into each device's
    ''' iotype.
    ''' </summary>
    Public Const IOTYPE_CONTROL As Short = 4
    '
    '
    ' Error codes
    '
    Public Const ERR_NONE As Short = 0
    Public Const ERR_SEND As Short = 1
    Public Const ERR_INIT As Short = 2
    '
    ' User Interface Types
    '
    Public Const UI_DROP_LIST As Short = 1
    Public Const UI_TEXT_BOX As Short = 2
    Public Const UI_CHECK_BOX As Short = 3
    Public Const UI_BUTTON As Short = 4
    Public Const UI_LABEL As Short = 5
    '
    ' Control Attributes
    '
    Public Const CATTR_NO_EDIT As Short = 1
    Public Const CATTR_ALLOW_TEXT_ENTRY As Short = 2


    ''' <summary>
    ''' Called from InitHW. On Error Resume Next lets a failing step fall through to the next one,
    ''' so CreateDevices still runs even if something before it raised. EnumerateDevices also
    ''' catches its own exceptions.
    ''' </summary>
    Private Sub InitDevices()
        On Error Resume Next
        EnumerateDevices()

        ' Only an unset code is replaced, so a value already in gBaseCode is kept. When devices
        ' exist, the default becomes the first letter in sorted order: letters {B, D} give "B".
        ' With no devices, gBaseCode stays empty and CreateDevices picks a start itself.
        If gBaseCode Is Nothing Then gBaseCode = ""
        If gBaseCode = "" Then
            If colBaseCodes.Count > 0 Then
                gBaseCode = colBaseCodes.GetByIndex(0)
            End If
        End If
        ' CreateDevices returns at once when colBaseCodes is non-empty, so devices are built only
        ' on a host with none tagged for this interface.
        CreateDevices()

    End Sub

    ''' <summary>
    ''' Rebuilds colBaseCodes from the host's device list. The outer Do restarts the whole scan
    ''' whenever the enumerator reports that the device count changed mid-walk, so the result comes
    ''' from a single uninterrupted pass. An exception is logged and leaves the collection holding
    ''' whatever was gathered before the failure.
    ''' </summary>
    Public Sub EnumerateDevices()
        Dim dv As Scheduler.clsDeviceEnumeration
        Dim sBaseCode As String
        Try

            Do
                dv = hs.GetDeviceEnumerator
                ' Clearing inside the outer loop matters: without it, a restarted scan would keep
                ' letters gathered during the abandoned pass.
                colBaseCodes.Clear()

                Do While Not dv.Finished
                    ' A count change abandons this pass. The test at the end of the outer loop
                    ' then sees the same flag and starts a fresh enumerator.
                    If dv.CountChanged Then Exit Do
                    Dim Device As Scheduler.Classes.DeviceClass
                    ' The Device Object properties contain the state details.
                    Device = dv.GetNext
                    ' GetNext can yield Nothing, and such entries are skipped.
                    If Device Is Nothing = False Then
                        ' Trim lets interface values stored with padding still match. The string
                        ' comparison is binary, so it is case-sensitive.
                        If Trim(Device.Interface(hs)) = IFACE_NAME Then
                            sBaseCode = Device.hc
                            ' Only the house code (hc) is kept, trimmed and upper-cased, so
                            ' devices A1 and a5 both record letter A. ContainsKey is needed
                            ' because SortedList.Add throws on a duplicate key.
                            If colBaseCodes.ContainsKey(sBaseCode.Trim.ToUpper) = False Then
                                colBaseCodes.Add(sBaseCode.Trim.ToUpper, sBaseCode.Trim.ToUpper)
                            End If
                        End If
                    End If
                Loop
                ' Leaves the outer loop only when the inner walk finished with no count change.
                If dv.CountChanged = False Then Exit Do
            Loop

        Catch ex As Exception
            hs.WriteLog(IFACE_NAME & " Error", "Exception in EnumerateDevices: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Deletes every device whose trimmed interface equals IFACE_NAME, logging each one by location
    ''' and name and then the total. RefList is cleared on every restart of the scan, so refs from
    ''' an abandoned pass are not queued twice. Their "will be deleted" log lines are written again,
    ''' though. If DeleteDevice throws, the deletions already made stay done and the exception is
    ''' logged.
    ''' </summary>
    Friend Sub RemoveAllPluginDevices(ByVal PluginName As String)
        Dim dv As Scheduler.clsDeviceEnumeration
        Dim RefList As New List(Of Long)
        Dim Ref As Long
        Try
            Do
                RefList.Clear()
                dv = hs.GetDeviceEnumerator

                Do While Not dv.Finished
                    If dv.CountChanged Then Exit Do
                    Dim Device As Scheduler.Classes.DeviceClass
                    ' The Device Object properties contain the state details.
                    Device = dv.GetNext
                    If Device Is Nothing = False Then
                        ' Uses the same trimmed, case-sensitive match as EnumerateDevices, so the
                        ' two methods agree on which devices belong to this interface.
                        If Trim(Device.Interface(hs)) = IFACE_NAME Then
                            RefList.Add(Device.ref)
                            hs.WriteLog(IFACE_NAME, Device.location & "." & Device.Name & "     will be deleted")
                        End If
                    End If
                Loop
                If dv.CountChanged = False Then Exit Do
            Loop
            ' Deleting only after the scan keeps this method's own deletions from changing the
            ' device count while the enumerator walks, which would otherwise make the loop above
            ' restart.
            For Each Ref In RefList
                hs.DeleteDevice(Ref)
            Next
            ' The total is the number of refs queued. If any DeleteDevice call throws, the Catch
            ' runs and this line is skipped.
            hs.WriteLog(IFACE_NAME, "        " & RefList.Count.ToString & " devices have been deleted")
        Catch ex As Exception
            hs.WriteLog(IFACE_NAME & " Error", "Exception in RemoveAllPluginDevices: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Returns the first unused code, a letter plus unit number, or an empty string when none is
    ''' found. The search starts at sCheck: "B5" scans B5 to B99, and a bare "B" scans from B1. It
    ''' then moves through the letters in colBaseCodes from index 0, each from unit 1. A code counts
    ''' as free when hs.DeviceExists returns -1. If every letter is exhausted, the callback supplies
    ''' a new letter and unit 1 of it is returned. Both gBaseCode and colBaseCodes can change as a
    ''' side effect.
    ''' </summary>
    Public Function GetDeviceCode(ByRef sCheck As String) As String

        Dim k As Short = 0
        Dim k2 As Short = 0
        Dim iCountExist As Integer = -1, s As String = ""
        Dim DevExist As Short = -1
        Dim booClearBaseCodes As Boolean = False
        ' A Nothing argument is treated like an empty one, so the first pass starts from the first
        ' collected letter.
        If Not sCheck Is Nothing Then
            s = sCheck.Trim
        End If

        ' Each pass tests one letter. The loop ends with a return, with a blank letter, or once
        ' colBaseCodes is empty.
        While True
            ' get next available base code
            If s = "" Then
                If colBaseCodes.Count > 0 Then
                    s = colBaseCodes.GetByIndex(0)
                End If
            End If
            ' A blank letter here means both the argument and the collection gave nothing, so the
            ' search goes straight to the callback.
            If s Is Nothing Then Exit While
            If Len(s.Trim) = 0 Then Exit While
            ' The text after the first character is read with Val, which takes leading digits and
            ' stops at the first non-digit. "C12" gives 12 and a bare "C" gives 1. "Cx" gives 0,
            ' so that scan starts at C0.
            If Len(s.Trim) > 1 Then
                k2 = Val(Mid(s.Trim, 2))
            Else
                k2 = 1
            End If
            ' Only the first character is kept as the letter. ToUpper is applied when each code is
            ' built, so a lower-case input still tests and returns an upper-case code.
            s = Left(s, 1)


            k = k2

            ' Units run up to 99, so a starting unit above 99 skips this letter's scan entirely.
            While k <= 99

                ' check if s & k is in use 
                DevExist = hs.DeviceExists(s.ToUpper & k.ToString)

                ' A result of -1 from DeviceExists is treated as a free code, and the first such
                ' unit is returned at once. With B5 and B6 in use and sCheck "B5", the result is
                ' "B7".
                If DevExist = -1 Then
                    Return s.ToUpper & k.ToString
                End If
                k = k + 1
            End While
            ' From the second exhausted pass on, the head of colBaseCodes is removed. The first
            ' pass usually scanned the letter from sCheck, so the head letter is kept and scanned
            ' next from unit 1. Trace with sCheck "B5" and letters {A, B}: B5 to B99, A1 to A99, A
            ' removed, B1 to B99, B removed. The list is then empty and the loop ends.
            If colBaseCodes.Count = 0 Then Exit While
            If booClearBaseCodes = True Then
                ' Any error from RemoveAt is swallowed, so the loop still reaches the emptiness
                ' check that follows.
                Try
                    colBaseCodes.RemoveAt(0)
                Catch

                End Try
            Else
                booClearBaseCodes = True
            End If
            If colBaseCodes.Count = 0 Then Exit While
            s = ""
        End While


        ' search for free X10 code if we did not find one available above
        iCountExist = callback.GetNextFreeIOCode

        ' A result of -1 from the callback means no code is left. The empty return makes
        ' CreateDevices stop before creating anything.
        If iCountExist = -1 Then
            hs.WriteLog(IFACE_NAME & " Error", "Sorry, all device codes used.")
            Return ""
        End If



        ' Chr turns the callback's number into a one-character letter. gBaseCode is overwritten
        ' here before unit 1 of that letter is returned, and CreateDevices then tests the run that
        ' starts at this code.
        gBaseCode = Chr(iCountExist)


        Return gBaseCode & "1"

    End Function
    ''' <summary>
    ''' Builds all 74 devices once, on a host with none tagged for this interface, giving them
    ''' consecutive unit codes under one letter. It gets a start from GetDeviceCode, splits it into
    ''' the letter (gBaseCode) and the unit (Count), proves the whole run is free, then creates each
    ''' device in turn. Under On Error Resume Next a failing host call is skipped and the next line
    ''' runs. Count is still incremented after each block, so later devices keep their planned
    ''' codes.
    ''' </summary>
    Public Sub CreateDevices()
        Dim Count As Short
        Dim NewDevice As Scheduler.Classes.DeviceClass
        Dim s As String = ""
        On Error Resume Next


        ' Any collected letter means devices already exist. In that case nothing is created, and
        ' gBaseCode keeps whatever InitDevices left in it.
        If colBaseCodes.Count > 0 Then Exit Sub

        ' colBaseCodes is empty at this point, so GetDeviceCode scans only the letter in
        ' gBaseCode, from unit 1 for a bare letter, and otherwise falls back to the callback. An
        ' empty gBaseCode goes straight to the callback.
        gBaseCode = GetDeviceCode(gBaseCode)

        If gBaseCode = "" Then Exit Sub

        ' Splits the returned code: "A12" gives gBaseCode "A" and Count 12, and a bare letter
        ' gives Count 1.
        If Len(gBaseCode) > 1 Then
            Count = Val(Mid(gBaseCode, 2))
            gBaseCode = Left(gBaseCode, 1)

        Else
            Count = 1
        End If

        ' The 74 devices below take consecutive unit numbers, so the whole run must be free. When
        ' a unit in the run is in use, the search resumes after that unit.
        Dim i As Short = 0
        While i < 74
            ' Trace, starting at A1 with A10 in use: at i = 9 the test hits A10, and
            ' GetDeviceCode("A11") returns the next free unit, say A11. Count becomes 11 and i
            ' resets to 0, so A11 to A84 are then checked from scratch.
            If hs.DeviceExists(gBaseCode & (Count + i).ToString) <> -1 Then
                s = GetDeviceCode(gBaseCode & (Count + i + 1).ToString)
                ' If no free code is left, the method stops here, before any device has been
                ' created.
                If s = "" Then Exit Sub
                ' GetDeviceCode may return a different letter from the callback, so both the
                ' letter and the unit are taken from its result.
                gBaseCode = Left(s, 1)
                Count = Val(Mid(s, 2))
                i = 0
            Else
                i = i + 1
            End If
        End While


        ' HS2 uses address/class
        ' CYNOREL uses ref

        NewDevice = CreateADevice(Ch1)
        ' Each block takes the next unit number in the order written, so that order fixes every
        ' reading's code. Starting at A1, Ch1 is A1, Ch2 is A2, Aux1 is A3, and Dropped Packets is
        ' A74. Inserting, removing or reordering a block renumbers every later device. The whole
        ' run was checked above; the codes are assigned in sequence. hc
        ' and dc are set before SetDeviceString because that call finds the device by the code hc
        ' & dc.
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        ' Power devices start with the string "0 Watts" and a value of 0.
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        ' The status and value calls find the device by a name built from IFACE_NAME, a space and
        ' the name passed to CreateADevice. CreateADevice also writes IFACE_NAME as the location,
        ' so both parts must stay in step for these calls to reach the new device.
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Ch1, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Ch1, 0)
        ' The log line reads hc, dc and Name back from the object, so it shows the code and name
        ' the device actually holds.
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice(Ch2)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Ch2, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Ch2, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        ' Aux1 to Aux5 take offsets 2 to 6 from the start, which is A3 to A7 when starting at A1.
        NewDevice = CreateADevice(Aux1)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Aux1, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux1, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice(Aux2)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Aux2, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux2, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice(Aux3)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Aux3, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux3, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice(Aux4)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Aux4, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux4, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice(Aux5)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Aux5, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux5, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        ' The second channel group starts at offset 7. Starting at A1, Ch3 is A8, Ch4 is A9, and
        ' Aux6 to Aux10 are A10 to A14.
        NewDevice = CreateADevice(Ch3)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Ch3, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Ch3, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice(Ch4)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Ch4, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Ch4, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice(Aux6)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Aux6, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux6, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice(Aux7)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Aux7, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux7, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice(Aux8)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Aux8, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux8, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice(Aux9)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Aux9, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux9, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice(Aux10)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Aux10, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux10, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        ' The third channel group starts at offset 14. Starting at A1, Ch5 is A15, Ch6 is A16, and
        ' Aux11 to Aux15 are A17 to A21.
        NewDevice = CreateADevice(Ch5)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Ch5, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Ch5, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice(Ch6)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Ch6, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Ch6, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice(Aux11)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Aux11, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux11, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice(Aux12)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Aux12, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux12, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice(Aux13)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Aux13, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux13, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice(Aux14)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Aux14, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux14, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1


        NewDevice = CreateADevice(Aux15)
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " " & Aux15, 17)
        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux15, 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        ' The fixed-name devices follow the 21 channel blocks. Starting at A1, Generated Energy is
        ' A22, Total Energy A23 and Net Energy A24. Each name literal appears once in
        ' CreateADevice and again in both by-name calls, so renaming only one copy sends the
        ' status and value calls to a different name.
        NewDevice = CreateADevice("Generated Energy")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Generated Energy", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Total Energy")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Total Energy", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Total Energy", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Net Energy")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Net Energy", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Net Energy", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        ' The four monthly devices, A25 to A28 when starting at A1, start with the string "Not
        ' Set" rather than a zero reading.
        NewDevice = CreateADevice("Energy This Month")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "Not Set", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Energy This Month", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Energy This Month", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Cost This Month")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "Not Set", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Cost This Month", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Cost This Month", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Energy Last Month")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "Not Set", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Energy Last Month", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Energy Last Month", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Cost Last Month")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "Not Set", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Cost Last Month", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Cost Last Month", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1


        ' AC Volts ECM 1 to 3 take A29 to A31 when starting at A1, and start at "0 Volts".
        NewDevice = CreateADevice("AC Volts ECM 1")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Volts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " AC Volts ECM 1", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " AC Volts ECM 1", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("AC Volts ECM 2")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Volts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " AC Volts ECM 2", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " AC Volts ECM 2", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("AC Volts ECM 3")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Volts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " AC Volts ECM 3", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " AC Volts ECM 3", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1


        ' Amps and Polar Watts devices alternate for each channel, from Ch1 Amps at A32 through
        ' Ch6 Polar Watts at A43 when starting at A1. The amps devices start at "0 Amps".
        NewDevice = CreateADevice("Ch1 Amps")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Amps", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch1 Amps", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch1 Amps", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1


        NewDevice = CreateADevice("Ch1 Polar Watts")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch1 Polar Watts", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch1 Polar Watts", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch2 Amps")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Amps", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch2 Amps", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch2 Amps", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch2 Polar Watts")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch2 Polar Watts", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch2 Polar Watts", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch3 Amps")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Amps", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch3 Amps", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch3 Amps", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch3 Polar Watts")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch3 Polar Watts", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch3 Polar Watts", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch4 Amps")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Amps", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch4 Amps", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch4 Amps", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch4 Polar Watts")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch4 Polar Watts", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch4 Polar Watts", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch5 Amps")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Amps", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch5 Amps", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch5 Amps", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch5 Polar Watts")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch5 Polar Watts", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch5 Polar Watts", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch6 Amps")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Amps", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch6 Amps", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch6 Amps", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch6 Polar Watts")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0 Watts", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch6 Polar Watts", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch6 Polar Watts", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        ' Seconds Accum ECM 1 to 3 take A44 to A46 when starting at A1. These and the accumulators
        ' after them start with a bare "0".
        NewDevice = CreateADevice("Seconds Accum ECM 1")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Seconds Accum ECM 1", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Seconds Accum ECM 1", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Seconds Accum ECM 2")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Seconds Accum ECM 2", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Seconds Accum ECM 2", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Seconds Accum ECM 3")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Seconds Accum ECM 3", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Seconds Accum ECM 3", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        ' The accumulators repeat the grouping of the first 21 devices, with each channel followed
        ' by its Polar twin. Starting at A1, they run from Ch1 Watt-Secs Accum at A47 to Aux15
        ' Watt-Secs Accum at A73.
        NewDevice = CreateADevice("Ch1 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch1 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch1 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch1 Polar Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch1 Polar Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch1 Polar Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch2 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch2 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch2 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch2 Polar Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch2 Polar Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch2 Polar Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        ' The Aux1 to Aux5 accumulators take offsets 50 to 54, which is A51 to A55 when starting
        ' at A1.
        NewDevice = CreateADevice("Aux1 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Aux1 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Aux1 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Aux2 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Aux2 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Aux2 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Aux3 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Aux3 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Aux3 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Aux4 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Aux4 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Aux4 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Aux5 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Aux5 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Aux5 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        ' The Ch3 group's accumulators begin at offset 55, which is A56 when starting at A1.
        NewDevice = CreateADevice("Ch3 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch3 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch3 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch3 Polar Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch3 Polar Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch3 Polar Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch4 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch4 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch4 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch4 Polar Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch4 Polar Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch4 Polar Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Aux6 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Aux6 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Aux6 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Aux7 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Aux7 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Aux7 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Aux8 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Aux8 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Aux8 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Aux9 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Aux9 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Aux9 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Aux10 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Aux10 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Aux10 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        ' The Ch5 group's accumulators begin at offset 64, which is A65 when starting at A1.
        NewDevice = CreateADevice("Ch5 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch5 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch5 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch5 Polar Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch5 Polar Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch5 Polar Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch6 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch6 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch6 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Ch6 Polar Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Ch6 Polar Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Ch6 Polar Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Aux11 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Aux11 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Aux11 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Aux12 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Aux12 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Aux12 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Aux13 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Aux13 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Aux13 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Aux14 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Aux14 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Aux14 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        NewDevice = CreateADevice("Aux15 Watt-Secs Accum")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Aux15 Watt-Secs Accum", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Aux15 Watt-Secs Accum", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1


        ' Dropped Packets is the 74th block. The run check at the top proved exactly 74 units
        ' free, so this is the last unit it reserved.
        NewDevice = CreateADevice("Dropped Packets")
        NewDevice.hc = gBaseCode
        NewDevice.dc = Count.ToString
        hs.SetDeviceString(NewDevice.hc & NewDevice.dc, "0", False)
        hs.SetDeviceStatusByName(IFACE_NAME & " Dropped Packets", 17)
        hs.SetDeviceValueByName(IFACE_NAME & " Dropped Packets", 0)
        hs.WriteLog(IFACE_NAME, "Device Created: " & NewDevice.hc & NewDevice.dc & " (" & IFACE_NAME & " " & NewDevice.Name & ")")
        Count = Count + 1

        ' Leaves gBaseCode as the letter plus the unit after the run. Starting at A1, Count ends
        ' at 75 and gBaseCode becomes "A75".
        gBaseCode &= Count.ToString

    End Sub

    ''' <summary>
    ''' Creates one host device named DeviceName, applies the settings shared by every device of
    ''' this interface, and returns it so the caller can set hc and dc. InterfaceVersion picks the
    ''' creation calls: below 3, a Short ref from NewDevice and GetDevice; otherwise an Integer ref
    ''' from NewDeviceRef and GetDeviceByRef. There is no error handling here, so a failure passes
    ''' to the caller, where the On Error Resume Next in CreateDevices skips it.
    ''' </summary>
    Public Function CreateADevice(ByVal DeviceName As String) As Scheduler.Classes.DeviceClass
        Dim dv As Scheduler.Classes.DeviceClass
        If InterfaceVersion < 3 Then
            Dim ref As Short
            ' All the rest is Legacy code for HS2

            ref = hs.NewDevice(DeviceName)
            dv = hs.GetDevice(ref)

        Else
            Dim ref As Integer
            ref = hs.NewDeviceRef(DeviceName)
            dv = hs.GetDeviceByRef(ref)

        End If
        ' The location is IFACE_NAME, the same prefix CreateDevices puts before each name in its
        ' by-name status and value calls.
        dv.location = IFACE_NAME
        ' Setting the interface to IFACE_NAME is what lets EnumerateDevices and
        ' RemoveAllPluginDevices recognise this device later.
        dv.Interface(hs) = IFACE_NAME
        dv.MISC_Set(hs, 16)  ' MISC_SHOW_VALUE
        dv.dev_type_string = IFACE_NAME
        dv.iotype = 4 ' IOTYPE_CONTROL
        dv.can_dim = False
        dv.status_support = False
        CreateADevice = dv

    End Function

    ''' <summary>
    ''' Prepares the devices and reports the outcome as a string. The result is empty on success or
    ''' when setup is skipped, and a message when the host is too old. It returns early if the X10,
    ''' IR or IO flag is already True, so device setup runs only while all three are False.
    ''' </summary>
    Public Function InitHW(ByRef port As Integer) As String

        On Error Resume Next

        If gX10Enabled = True Or gIREnabled = True Or gIOEnabled = True Then Return ""

        Dim iVer As Short
        ' The host's version is read into a local here, while CreateADevice reads the module field
        ' InterfaceVersion instead.
        iVer = hs.InterfaceVersion
        If iVer < 2 Then
            ' We cannot log in v1 !
            Return "Newer version of HomeSeer required to run " & IFACE_NAME
        End If

        ' Reached only when the host reports version 2 or higher.
        InitDevices()

        ' The result is empty after InitDevices whether or not any devices were created, since
        ' that routine returns nothing.
        Return ""
    End Function

End Module
