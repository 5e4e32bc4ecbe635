' Shared module for the Z-Wave thermostat interface: global settings and state, logging, text
' labels for thermostat enums, command-class number tables, and file and device helpers. Web form
' posts flow through GetFormData, which counts the name=value pairs, sizes the pair array and
' fills it with text decoded by UrlDecode. Temperature and setpoint changes flow through
' CheckValueTrigger, which builds a wildcard trigger key with BuildTriggerValues and fetches
' candidates from gHSPI.PreCheckTrigger. It then fires each candidate whose stored threshold the
' new value passes.
Imports System.IO
Imports Scheduler.HSPI_ZWAVETHERM

Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports System.Text

Namespace HSPI_ZWAVETHERM
Module ZWTherm_Util
    Public CC As Zensys.ZWave.CommandClasses.Types
    Public Const IFACE_NAME As String = "ZWave Thermostats"
    Public Const CONFIG_LINK As String = "ZWStat_config"
    Public Const STATUS_LINK As String = "ZWStat_status"
    Public Const NO_X10 As Integer = 17
    Public Const UI_DROP_LIST As Integer = 1
    Public Const UI_TEXT_BOX As Integer = 2
    Public Const UI_CHECK_BOX As Integer = 3
    Public Const UI_BUTTON As Integer = 4
    Public Const UI_LABEL As Integer = 5

    ''' <summary>
    ''' Inclusive bounds for the lists TemperatureValues builds, one pair per scale; left at 0 they
    ''' give a one-entry list.
    ''' </summary>
    Public gAbsMinTempF As Integer
    Public gAbsMaxTempF As Integer

    Public gAbsMinTempC As Integer
    Public gAbsMaxTempC As Integer
    ''' <summary>
    ''' Gates Log: debug-typed messages are written only while this is True.
    ''' </summary>
    Public gDebug As Boolean
    Public gZWErrorsDisabled As Boolean
    Public gStatColl As New Collection 'zwave thermostat objects
    Public gInterfaceStatus As interface_status_values

    ''' <summary>
    ''' Recreates the collection if it was set to Nothing, so reading the count never fails on a
    ''' missing collection.
    ''' </summary>
    Public ReadOnly Property gStats() As Integer
        Get
            If gStatColl Is Nothing Then gStatColl = New Collection
            Return gStatColl.Count
        End Get
    End Property
    Public gIOEnabled As Boolean

    Public sp As New Statuspage
    ''' <summary>
    ''' GetFormData's ByRef parameters share these names and shadow them inside it; the globals
    ''' change only when passed in as its arguments.
    ''' </summary>
    Public lPairs As Integer 'variable read to store to config file
    Public tPair() As pair
    Public ActionTrigger As New ActionTrigger

    ''' <summary>
    ''' Set by GetFormData to the text before ? minus its first character, so /ZWStat_config?a=1
    ''' gives ZWStat_config; empty when there is no ?.
    ''' </summary>
    Private sWebPage As String = ""

    <Serializable()> _
    Enum LT As Integer
        Normal = 0
        Debug = 1
    End Enum

    ''' <summary>
    ''' Every character from Chr(1) to Chr(31) becomes its code in angle brackets, so a tab becomes
    ''' &lt;9&gt; and CR LF becomes &lt;13&gt;&lt;10&gt;; Chr(0) is left alone. Debug messages go
    ''' under the name with DEBUG appended, and only while gDebug is True. Normal messages are
    ''' always written.
    ''' </summary>
    Public Sub Log(ByVal Msg As String, Optional ByVal type As LT = LT.Normal)
        Dim Val As Integer

        For Val = 1 To 31 'strip any control characters
            Msg = Replace(Msg, Chr(Val), "<" & CStr(Val) & ">")
        Next Val
        If gDebug And (type = LT.Debug) Then
            hsiface.WriteLog(IFACE_NAME & " DEBUG", Msg)
        ElseIf type <> LT.Debug Then
            hsiface.WriteLog(IFACE_NAME, Msg)
        End If
    End Sub

    ''' <summary>
    ''' VERSION and SET share the value 1, so converting 1 back to a name cannot tell them apart;
    ''' TFMCC, THCC and TSCC have the same overlap.
    ''' </summary>
    Public Enum TMCC As Integer
        THERMOSTAT_MODE_VERSION = 1

        THERMOSTAT_MODE_SET = 1
        THERMOSTAT_MODE_GET = 2
        THERMOSTAT_MODE_REPORT = 3
        THERMOSTAT_MODE_SUPPORTED_GET = 4
        THERMOSTAT_MODE_SUPPORTED_REPORT = 5
    End Enum

    ''' <summary>
    ''' Any TMO value without a case gives (Invalid).
    ''' </summary>
    Public Function GetModeOperatingString(ByVal Mode As Thermostat.TMO) As String
        ' Returns the full string representing the mode
        Select Case Mode
            Case Is = Thermostat.TMO.Cooling
                Return "Cooling"
            Case Is = Thermostat.TMO.FanOnly
                Return "FanOnly"
            Case Is = Thermostat.TMO.Heating
                Return "Heating"
            Case Is = Thermostat.TMO.Idle
                Return "Idle"
            Case Is = Thermostat.TMO.PendingCool
                Return "PendingCool"
            Case Is = Thermostat.TMO.PendingHeat
                Return "PendingHeat"
            Case Is = Thermostat.TMO.Vent
                Return "Vent"
            Case Else
                Return "(Invalid)"
        End Select
    End Function

    ''' <summary>
    ''' Labels match the member names except AuxEmerg, shown as Aux/Emerg; unlisted values give
    ''' (Invalid).
    ''' </summary>
    Public Function GetModeString(ByVal Mode As Thermostat.TM) As String
        ' Returns the full string representing the mode
        Select Case Mode
            Case Is = Thermostat.TM.Auto
                Return "Auto"
            Case Is = Thermostat.TM.AutoChangeover
                Return "AutoChangeover"
            Case Is = Thermostat.TM.AuxEmerg
                Return "Aux/Emerg"
            Case Is = Thermostat.TM.Away
                Return "Away"
            Case Is = Thermostat.TM.Cool
                Return "Cool"
            Case Is = Thermostat.TM.DryAir
                Return "DryAir"
            Case Is = Thermostat.TM.EnergySaveCool
                Return "EnergySaveCool"
            Case Is = Thermostat.TM.EnergySaveHeat
                Return "EnergySaveHeat"
            Case Is = Thermostat.TM.FanOnly
                Return "FanOnly"
            Case Is = Thermostat.TM.Furnace
                Return "Furnace"
            Case Is = Thermostat.TM.Heat
                Return "Heat"
            Case Is = Thermostat.TM.MoistAir
                Return "MoistAir"
            Case Is = Thermostat.TM.Off
                Return "Off"
            Case Is = Thermostat.TM.Resume
                Return "Resume"
            Case Else
                Return "(Invalid)"
        End Select
    End Function

    ''' <summary>
    ''' Unlike GetModeString, this gives an empty string for Auto, AuxEmerg, FanOnly, Off, Resume
    ''' and any unlisted value; the other modes map to their member names.
    ''' </summary>
    Public Function GetSPModeString(ByVal Mode As Thermostat.TM) As String
        ' Returns the full string representing the mode
        Select Case Mode
            Case Is = Thermostat.TM.Auto
                Return ""
            Case Is = Thermostat.TM.AutoChangeover
                Return "AutoChangeover"
            Case Is = Thermostat.TM.AuxEmerg
                Return ""
            Case Is = Thermostat.TM.Away
                Return "Away"
            Case Is = Thermostat.TM.Cool
                Return "Cool"
            Case Is = Thermostat.TM.DryAir
                Return "DryAir"
            Case Is = Thermostat.TM.EnergySaveCool
                Return "EnergySaveCool"
            Case Is = Thermostat.TM.EnergySaveHeat
                Return "EnergySaveHeat"
            Case Is = Thermostat.TM.FanOnly
                Return ""
            Case Is = Thermostat.TM.Furnace
                Return "Furnace"
            Case Is = Thermostat.TM.Heat
                Return "Heat"
            Case Is = Thermostat.TM.MoistAir
                Return "MoistAir"
            Case Is = Thermostat.TM.Off
                Return ""
            Case Is = Thermostat.TM.Resume
                Return ""
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns the member names unchanged, while DisplayFanModeString adds spaces and shows FanOn
    ''' as On.
    ''' </summary>
    Public Function GetFanModeString(ByVal FanMode As Thermostat.TMF) As String
        ' Returns the full string representing the fan_mode
        Select Case FanMode
            Case Is = Thermostat.TMF.Auto
                Return "Auto"
            Case Is = Thermostat.TMF.AutoHigh
                Return "AutoHigh"
            Case Is = Thermostat.TMF.FanOn
                Return "FanOn"
            Case Is = Thermostat.TMF.OnHigh
                Return "OnHigh"
            Case Else
                Return "(Invalid)"
        End Select
    End Function
    Public Function DisplayFanModeString(ByVal FanMode As Thermostat.TMF) As String
        ' Returns the string representing the nicely formatted fan_mode
        Select Case FanMode
            Case Is = Thermostat.TMF.Auto
                Return "Auto"
            Case Is = Thermostat.TMF.AutoHigh
                Return "Auto High"
            Case Is = Thermostat.TMF.FanOn
                Return "On"
            Case Is = Thermostat.TMF.OnHigh
                Return "On High"
            Case Else
                Return "(Invalid)"
        End Select
    End Function

    ''' <summary>
    ''' Covers only Idle, Low and High; any other TMFS value gives (Invalid).
    ''' </summary>
    Public Function GetFanModeOperatingString(ByVal FanMode As Thermostat.TMFS) As String
        'Returns the full string representing the fan_mode_operating
        Select Case FanMode
            Case Is = Thermostat.TMFS.Idle
                Return "Idle"
            Case Is = Thermostat.TMFS.Low
                Return "Low"
            Case Is = Thermostat.TMFS.High
                Return "High"
            Case Else
                Return "(Invalid)"
        End Select
    End Function

    Public Enum TFMCC As Integer
        THERMOSTAT_FAN_MODE_VERSION = 1

        THERMOSTAT_FAN_MODE_SET = 1
        THERMOSTAT_FAN_MODE_GET = 2
        THERMOSTAT_FAN_MODE_REPORT = 3
        THERMOSTAT_FAN_MODE_SUPPORTED_GET = 4
        THERMOSTAT_FAN_MODE_SUPPORTED_REPORT = 5
    End Enum

    ''' <summary>
    ''' The fan state class defines only get and report, numbered 2 and 3.
    ''' </summary>
    Public Enum TFSCC As Integer
        THERMOSTAT_FAN_STATE_VERSION = 1

        THERMOSTAT_FAN_STATE_GET = 2
        THERMOSTAT_FAN_STATE_REPORT = 3
    End Enum

    ''' <summary>
    ''' The numbering has gaps: nothing is defined for 7, 8 or 14 through 16.
    ''' </summary>
    Public Enum THCC As Integer
        THERMOSTAT_HEATING_VERSION = 1

        THERMOSTAT_HEATING_MODE_SET = 1
        THERMOSTAT_HEATING_MODE_GET = 2
        THERMOSTAT_HEATING_MODE_REPORT = 3
        THERMOSTAT_HEATING_SETPOINT_SET = 4
        THERMOSTAT_HEATING_SETPOINT_GET = 5
        THERMOSTAT_HEATING_SETPOINT_REPORT = 6
        THERMOSTAT_HEATING_RELAY_STATUS_GET = 9
        THERMOSTAT_HEATING_RELAY_STATUS_REPORT = 10

        THERMOSTAT_HEATING_STATUS_SET = 11
        THERMOSTAT_HEATING_STATUS_GET = 12
        THERMOSTAT_HEATING_STATUS_REPORT = 13
        THERMOSTAT_HEATING_TIMED_OFF_SET = 17
    End Enum

    Public Enum TOSCC As Integer
        THERMOSTAT_OPERATING_STATE_VERSION = 1

        THERMOSTAT_OPERATING_STATE_GET = 2
        THERMOSTAT_OPERATING_STATE_REPORT = 3
    End Enum

    Public Enum TSCC As Integer
        THERMOSTAT_SETPOINT_VERSION = 1

        THERMOSTAT_SETPOINT_SET = 1
        THERMOSTAT_SETPOINT_GET = 2
        THERMOSTAT_SETPOINT_REPORT = 3
        THERMOSTAT_SETPOINT_SUPPORTED_GET = 4
        THERMOSTAT_SETPOINT_SUPPORTED_REPORT = 5
    End Enum

    ''' <summary>
    ''' Copies an embedded resource of the running assembly to a file. It returns an empty string on
    ''' success, or a message for the first failure. An existing file is deleted first because
    ''' FileMode.CreateNew throws when the file exists. Each failure path closes the streams opened
    ''' so far before returning.
    ''' </summary>
    Public Function GetResourceToFile(ByVal resname As String, ByVal filename As String) As String
        Dim fs As Stream
        Dim bw As BinaryWriter
        Dim bytearray() As Byte
        Dim temp As Integer
        Dim fst As FileStream
        Dim errmsg As String = ""
        Dim assy As System.Reflection.Assembly

        errmsg = ""
        If IO.File.Exists(filename) Then 'we cannot get the file stream unless we delete the file first!
            Try
                IO.File.Delete(filename)
            Catch ex As Exception
                errmsg = "Deleting file " & filename & ", Error returned is " & ex.Message
                Return errmsg 'exit now
            End Try
        End If
        Try
            fst = New FileStream(filename, FileMode.CreateNew) 'output file stream
        Catch e1 As IO.DirectoryNotFoundException
            errmsg = "Cannot create file, the containing folder does not exist: " & filename
            Return errmsg 'exit now
        Catch ex As Exception
            errmsg = "Creating file stream for " & resname & ", Error returned is " & ex.Message
            Return errmsg 'exit now
        End Try
        ' Closing a BinaryWriter also closes its underlying stream, which is why the error paths
        ' close only bw.
        bw = New BinaryWriter(fst)
        assy = Reflection.Assembly.GetExecutingAssembly()
        Try
            fs = assy.GetManifestResourceStream(resname)
        Catch ex As Exception
            errmsg = "Creating resource file stream for " & resname & ", Error returned is " & ex.Message
            bw.Close()
            Return errmsg ' exit now
        End Try
        ' GetManifestResourceStream returns Nothing for an unknown name instead of throwing, so
        ' that case needs its own check.
        If fs Is Nothing Then
            errmsg = "Creating resource file stream for " & resname & ", resource not found"
            bw.Close()
            Return errmsg ' exit now
        End If

        ' The whole resource is read into memory in one call, so its length must fit in an
        ' Integer.
        ReDim bytearray(CInt(fs.Length) - 1) 'create byte array
        Try
            temp = fs.Read(bytearray, 0, CInt(fs.Length)) 'read into byte array
        Catch ex As Exception
            errmsg = "Reading resource stream from " & resname & ", Error returned is " & ex.Message
            fs.Close()
            bw.Close()
            Return errmsg ' exit now
        End Try
        Try
            ' Bytes go straight to the FileStream; the BinaryWriter serves only to close it.
            fst.Write(bytearray, 0, bytearray.Length)
        Catch ex As Exception
            errmsg = "Writing file from stream resource " & resname & ", Error returned is " & ex.Message
            fs.Close()
            bw.Close()
            Return errmsg ' exit now
        End Try

        fs.Close()
        bw.Close()
        fst.Close()
        Return errmsg
    End Function

    ''' <summary>
    ''' Joins the four file version parts as major.minor.build.private, for example 1.2.0.5. N/A is
    ''' returned only if formatting throws. The FileVersionInfo lookup sits outside the Try, so its
    ''' exception for a missing file reaches the caller.
    ''' </summary>
    Public Function GetVersionInfo(ByVal sFile As String) As String
        Dim fvi As FileVersionInfo
        Dim sInfo As String = "N/A"

        fvi = FileVersionInfo.GetVersionInfo(sFile)
        Try
            sInfo = fvi.FileMajorPart.ToString & "." & _
                fvi.FileMinorPart.ToString & "." & _
                fvi.FileBuildPart.ToString & "." & _
                fvi.FilePrivatePart.ToString
        Catch ex As Exception
            hsiface.WriteLog(IFACE_NAME, "Error in GetVersionInfo, " & ex.Message)
        End Try
        Return sInfo
    End Function

    ''' <summary>
    ''' Creates a device through hsiface.NewDeviceEx and fills its fields late-bound, since dv is
    ''' typed Object. Location, interface and type string are all set to IFACE_NAME. If creation or
    ''' any assignment throws, it logs the error and returns Nothing.
    ''' </summary>
    Public Function InitDevice(ByVal device_name As String, ByVal hc As String, _
                                    ByVal dc As Integer, ByVal flags As Integer) As Object
        Dim dv As Object  'device
        Try
            dv = hsiface.NewDeviceEx(device_name)

            dv.location = IFACE_NAME
            dv.hc = hc
            dv.dc = dc
            dv.[interface] = IFACE_NAME
            dv.status = NO_X10
            dv.misc = flags
            dv.dev_type_string = IFACE_NAME
            dv.iotype = 4

            InitDevice = dv
        Catch ex As Exception
            hsiface.WriteLog(IFACE_NAME, "Error initializing device: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the file with data and returns an empty string, or the exception message, which is
    ''' also logged. The old file is deleted permanently, skipping the recycle bin.
    ''' </summary>
    Public Function SaveToFile(ByVal fname As String, ByVal data As String) As String

        Try
            If My.Computer.FileSystem.FileExists(fname) Then
                My.Computer.FileSystem.DeleteFile(fname, _
                FileIO.UIOption.OnlyErrorDialogs, _
                FileIO.RecycleOption.DeletePermanently)
            End If
            My.Computer.FileSystem.WriteAllText(fname, data, False)
        Catch ex As Exception
            hsiface.WriteLog(IFACE_NAME, "Error in SaveToFile, " & ex.Message)
            Return ex.Message
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Builds whole degrees from minimum to maximum inclusive, each preceded by a tab, so min 20
    ''' and max 22 give tab 20 tab 21 tab 22. Celsius is used when Scale is C or when
    ''' gGlobalTempScaleF is False, so the global setting overrides a Fahrenheit request. A minimum
    ''' above the maximum gives an empty string.
    ''' </summary>
    Public Function TemperatureValues(ByVal Scale As Thermostat.TS) As String
        ' Returns lists of temperatures for both Celsius and Fahrenheit
        Dim Temp As Integer
        Dim s As String = ""

        If Scale = Thermostat.TS.C Or (Not gGlobalTempScaleF) Then
            For Temp = gAbsMinTempC To gAbsMaxTempC
                s = s & vbTab & CStr(Temp)
            Next
        Else
            For Temp = gAbsMinTempF To gAbsMaxTempF
                s = s & vbTab & CStr(Temp)
            Next
        End If
        Return s
    End Function

    Public Enum TempOrSetpoint As Integer
        Temp = 1
        Setpoint = 2
    End Enum

    Public Enum interface_status_values As Integer
        ERR_NONE = 0
        ERR_SEND = 1
        ERR_INIT = 2
        ERR_NOTREADY = 3
    End Enum

    ''' <summary>
    ''' Puts Chr(2) between the nine values, giving positions 0 to 8: Mode, Mdop, Fan, Fanop, Setp,
    ''' SpRel, SpVal, Temp, Tempval. Callers prepend three more fields, so in a full trigger string
    ''' SpVal sits at index 9 and Tempval at 11.
    ''' </summary>
    Public Function BuildTriggerValues(ByVal Mode As String, ByVal Mdop As String, ByVal Fan As String, ByVal Fanop As String, ByVal Setp As String, ByVal SpRel As String, _
    ByVal SpVal As String, ByVal Temp As String, ByVal Tempval As String) As String
        ' Builds a string to trigger everything related to IF a Z-Wave Thermostat Changes
        Try
            BuildTriggerValues = Join(New String() {Mode, Chr(2), Mdop, Chr(2), Fan, Chr(2), Fanop, Chr(2), Setp, Chr(2), _
            SpRel, Chr(2), SpVal, Chr(2), Temp, Chr(2), Tempval}, "")
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Both directions are checked, so one change can fire Greater Than and Less Than triggers in
    ''' the same call.
    ''' </summary>
    Public Sub CheckValueTrigger(ByVal TName As String, ByVal Value As Double, _
                                    ByVal TempSetpoint As TempOrSetpoint, Optional ByVal SetPType As String = "")
        CheckValueTrigger_Util(TName, Value, TempSetpoint, "Greater Than", SetPType)
        CheckValueTrigger_Util(TName, Value, TempSetpoint, "Less Than", SetPType)
    End Sub
    Private Sub CheckValueTrigger_Util(ByVal TName As String, ByVal Value As Double, ByVal TempSetpoint As TempOrSetpoint, _
    ByVal Comparison As String, Optional ByVal SetPType As String = "")
        ' tname  - trigger name choosen by user
        ' value - change value of mode all the time
        Dim TriggersArray() As String = Nothing
        Dim TriggerString As String
        Dim Triggers As String = ""
        Dim TriggerElements() As String
        Dim j As Integer
        Dim location As Integer
        Dim ComputedValue As Integer


        TriggerString = ""
        Try
            ' Temperature keys wildcard every field except Temp, which carries the comparison.
            ' Setpoint keys fix Setp to SetPType and put the comparison in SpRel. Any other
            ' TempSetpoint value leaves the key empty.
            If TempSetpoint = TempOrSetpoint.Temp Then
                TriggerString = IFACE_NAME & Chr(2) & IFACE_NAME & " Trigger" & Chr(2) & TName & Chr(2) & _
                BuildTriggerValues("*", "*", "*", "*", "*", "*", "*", Comparison, "*")
            ElseIf TempSetpoint = TempOrSetpoint.Setpoint Then
                TriggerString = IFACE_NAME & Chr(2) & IFACE_NAME & " Trigger" & Chr(2) & TName & Chr(2) & _
                BuildTriggerValues("*", "*", "*", "*", SetPType, Comparison, "*", "*", "*")
            End If
            ' Get all the triggers available with this TName
            Try
                ' An exception here is handled as if no triggers matched.
                TriggersArray = gHSPI.PreCheckTrigger(TriggerString)
            Catch ex As Exception
                TriggersArray = Nothing
            End Try
            If TriggersArray Is Nothing = False Then
                If TriggersArray.Length > 0 Then
                    For j = 0 To TriggersArray.Length - 1
                        Triggers = TriggersArray(j)
                        If String.IsNullOrEmpty(Triggers) = False Then
                            ' Each trigger is made up of a bunch of other values separated by Chr(2)
                            TriggerElements = Split(Triggers, Chr(2))
                            If TriggerElements Is Nothing = False Then
                                If TempSetpoint = TempOrSetpoint.Temp Then
                                    ' Threshold index: three prefix fields plus Tempval's position
                                    ' 8 gives 11, or plus SpVal's position 6 gives 9. Shorter
                                    ' triggers are skipped.
                                    ComputedValue = 11
                                Else
                                    ComputedValue = 9
                                End If
                                If TriggerElements.Length > ComputedValue Then
                                    Try
                                        ' Val reads the leading number, so 70x gives 70 and plain
                                        ' text gives 0. CInt rounds half to even, so a Value of
                                        ' 70.5 counts as 70. Comparisons are strict: against a
                                        ' threshold of 70, 71.6 becomes 72 and fires Greater Than,
                                        ' while exactly 70 fires neither.
                                        location = CInt(Val(TriggerElements(ComputedValue).Trim))

                                        ' Any comparison text without greater is handled as less
                                        ' than.
                                        If Comparison.ToLower.Contains("greater") = True Then
                                            If CInt(Value) > location Then
                                                gHSPI.CheckTrigger(Triggers)
                                            End If
                                        Else
                                            If CInt(Value) < location Then
                                                gHSPI.CheckTrigger(Triggers)
                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' any garbage in the trigger value nulls it out
                                    End Try
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Log("Exception in CheckValueTrigger Utility line " & Erl().ToString & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Treats the characters as base-256 digits with the last one least significant, so AB gives 65
    ''' × 256 + 66 = 16706, and an empty string gives 0. The powers are Double. Past three
    ''' characters the total can exceed Integer range, and the conversion then throws
    ''' OverflowException.
    ''' </summary>
    Public Function AscOfString(ByVal str As String) As Integer
        ' Returns an Integer based on ascii value of each character 
        Dim binary As System.Array
        Dim result As Integer = 0
        Dim iter As Integer
        binary = str.ToCharArray
        System.Array.Reverse(binary)
        For iter = 0 To binary.Length - 1
            result += (Asc(binary(iter)) * (256 ^ iter))
        Next
        Return result
    End Function

    '' This subroutine pulls the name value pairs from a form posting
    '' into a global structure of type pair
    Friend Sub GetFormData(ByRef sFormData As String, ByRef lPairs As Integer, _
        ByRef tPair() As pair)

        ' Works in two passes: one counts = signs to size tPair, the next fills names and values.
        ' For /page?a=1&b=x+y it finds a=1 and b=x y and sets sWebPage to page. ReDim
        ' tPair(lPairs) makes one more slot than there are pairs, and the last slot is never
        ' filled. Every raw = counts as a pair, so values must arrive with = encoded.
        Dim lCur, lEnd, lEqu, i As Integer
        Dim iQue As Short

        lCur = 1 'start at first character
        lPairs = 0

        If InStr(sFormData, "?") > 0 Then
            sWebPage = Left(sFormData, InStr(sFormData, "?") - 1)
            sWebPage = Right(sWebPage, Len(sWebPage) - 1)
        Else
            sWebPage = ""
        End If
        'Count number of pairs
        Do
            lEqu = InStr(lCur, sFormData, "=") 'find the next = 
            If lEqu = 0 Then Exit Do '= not found, so exit
            lCur = lEqu + 1 'next starting point
            lPairs += 1 'count the pair
        Loop

        ReDim tPair(lPairs)
        lCur = 1 'back to the beginning
        'populate the array
        For i = 0 To lPairs - 1
            lEqu = InStr(lCur, sFormData, "=") 'find next = sign
            If lEqu = 0 Then Exit Sub 'should not happen/= not found, so exit
            ' Only the first pair can follow the page name. With no ?, iQue is 0 and the name is
            ' read from the start, the same as the ordinary branch.
            If lCur = 1 Then 'handles web page name
                iQue = CShort(InStr(sFormData, "?"))
                If iQue < lEqu Then 'url and web page, so get web page
                    tPair(i).Name = UrlDecode(Mid(sFormData, iQue + 1, lEqu - (iQue + 1)))
                Else 'ordinary name=value pair
                    tPair(i).Name = UrlDecode(Mid(sFormData, lCur, lEqu - lCur))
                End If
            Else 'ordinary name=value pair
                tPair(i).Name = UrlDecode(Mid(sFormData, lCur, lEqu - lCur))
            End If
            'Look for ending ampersand
            lEnd = InStr(lEqu, sFormData, "&")
            ' With no & after the =, the value runs to the end of the string.
            If lEnd = 0 Then lEnd = Len(sFormData) + 1 'point at the end of the string
            tPair(i).Value = UrlDecode(Mid(sFormData, lEqu + 1, lEnd - lEqu - 1))
            lCur = lEnd + 1
        Next i

    End Sub

    ''' <summary>
    ''' Turns + into spaces, then each %xx into the character with that hex code, dropping the two
    ''' digits, so a%20b+c gives a b c. Because + is handled first, %2B yields a literal +. The
    ''' pointer steps past each decoded character, so %2541 gives %41 and is not decoded twice. If
    ''' the two characters are not hex, the error skips the replacement and the sequence stays as
    ''' written.
    ''' </summary>
    Friend Function UrlDecode(ByRef sEncoded As String) As String
        On Error Resume Next
        Dim lPtr As Integer
        UrlDecode = sEncoded
        If sEncoded = "" Then Exit Function 'Nothing to decode

        'First, substitute + for spaces
        lPtr = 1
        Do
            lPtr = InStr(lPtr, sEncoded, "+")
            If lPtr = 0 Then Exit Do 'no more "+" signs
            Mid(sEncoded, lPtr, 1) = " " 'Substitute a space
            lPtr += 1
        Loop

        'Next, we must look for "%xx" characters
        lPtr = 1
        Do
            lPtr = InStr(lPtr, sEncoded, "%")
            If lPtr = 0 Then Exit Do
            Err.Clear()
            Mid(sEncoded, lPtr, 1) = Chr(CInt("&H" & Mid(sEncoded, lPtr + 1, 2)))
            If Err.Number = 0 Then sEncoded = Left(sEncoded, lPtr) & Mid(sEncoded, lPtr + 3)
            lPtr += 1
        Loop

        Return sEncoded
    End Function
End Module
End Namespace
