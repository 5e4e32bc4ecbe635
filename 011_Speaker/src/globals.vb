' Holds the speaker client's process-wide state (settings, audio players, speech objects, window
' geometry) and the helpers that load and store it. RestoreSettings builds an instance name from
' the command line and hands it to RestoreInstance, which reads each key from the
' "<instance>-Settings" section of Speaker.ini through GetINISetting. SaveSettings writes the same
' keys back through SaveINISetting. The password is stored as hex produced by EncodeHexUTF8 and
' read back with DecodeHex, which hands marker-prefixed text to DecodeHexW. GetWavDevices lists
' winmm output devices, and GetWaveID looks names up in gWaveDevices, so that collection must be
' filled first.
Imports System.Runtime.InteropServices
Imports HomeSeerAPI
Imports System.Globalization
Imports System.Threading
Imports System.Text

Module globals

    ''' <summary>
    ''' Builds a string by turning each byte of the table into a character, in array order, and
    ''' appending it.
    ''' </summary>
    Friend Function Assemble1() As String
        Dim ss() As Byte = {75, 69, 89, 95, 80, 76, 65, 67, 69, 72, 79, 76, 68, 69, 82}
        Dim o As String = ""
        Dim ci As CultureInfo = New CultureInfo("en-US")

        ' UBound returns the last index, so every byte is visited exactly once.
        For i As Integer = 0 To UBound(ss)
            o = o & Convert.ToChar(Chr(ss(i)), ci)
        Next
        Return o
    End Function
    '----------
    'System Constants and variables.
    '----------
    Public Const SPEAKER_INTERFACE_VERSION As Short = 10

    ''' <summary>
    ''' Persisted as its numeric enum value by SaveSettings and read back with a default of 0.
    ''' </summary>
    Public gLastListeningMode As sapi.listen_modes
    Public gFatalProblem As Boolean = False
    Public gAutoConnect As Boolean
    Public gConnectLocal As Boolean
    Public gServer As String
    Public gPortNumber As String
    Public gIsListening As Boolean
    Public gInstanceName As String
    Public gSpeakFalseVR As Boolean
    Public gVREnabled As Boolean
    Public gAutoConnectTimeout As Integer
    Public gSpeakBalloon As Boolean

    Public gStartMinimized As Boolean

    Public gAttentionPhrase As String
    Public gAttentionAckPhrase As String
    Public gIgnorePhrase As String
    Public gIgnoreAckPhrase As String
    Public gFirstTime As Boolean
    ''' <summary>
    ''' This initializer is replaced once RestoreInstance runs, because it assigns the stored or
    ''' default phrase to each of these fields.
    ''' </summary>
    Public gYesPhrase As String = "+yes ?please"
    Public gNoPhrase As String = "no ?thank you"
    Public gDoNotUnderstand As String = "I don't understand"
    Public SelectedVrEngine As String
    Public gCommandTimeout As Integer
    Public gConnectionPassword As String
    Public gConnectionUser As String
    Public gShowMediaControls As Boolean

    Public HSC As CAPI2.Spkr_Connect

    'Audio Variables
    Public gAudioMute As Boolean
    Public gTTSDevice As String
    Public gTTSVoice As String
    Public gTTSSpeed As Integer
    Public gTTSVolume As Integer

    Public gWaveVolume As Integer
    Public gMediaVolume As Integer

    Public gMediaPlayer As clsMP                'media player audio playback library.
    Public gWavePlayer As clsMP                 'wave file playback library
    Public gNoMediaPlayer As Boolean

    Public gsapi As sapi                        'speech API library

    Public gSvrPort As Integer
    Public gSvrIpaddress As String

    Public gWorkingDir As String

    Public gMainForm As FrmSpeaker          'so we can interact with it from any class

    Public gSpeakHost As ISpeechAPI
    ''' <summary>
    ''' Collection of wave_info items that GetWaveID scans. While it is empty, GetWaveID returns 0
    ''' for every name.
    ''' </summary>
    Public gWaveDevices As New Collection

    'Main window position and size
    Public lMainLeft As Integer
    Public lMainTop As Integer
    Public lMainWidth As Integer
    Public lMainHeight As Integer

    Public Structure plugin_info
        Public name As String
        Public filename As String
        Public objref As Object
    End Structure
    ''' <summary>
    ''' Declared with upper bound 0, so it starts with a single empty element at index 0.
    ''' </summary>
    Public gAllPlugins(0) As plugin_info


    Public Class wave_info
        Public DeviceID As Integer
        Public DeviceName As String
    End Class

    Public gPhrasesChanged As Boolean = True
    Public gLocalHostName As String = "localhost"
    Public gLocalIP As String = ""

    Public ConfigChangePending As Boolean

    Declare Auto Function waveOutGetNumDevs Lib "winmm.dll" () As Integer
    Declare Auto Function waveOutGetDevCaps Lib "winmm.dll" (ByVal uDeviceID As Integer, ByRef lpCaps As WAVEOUTCAPS, ByVal uSize As Integer) As Integer

    ''' <summary>
    ''' Sequential layout with CharSet.Auto mirrors the native capabilities record, so szPname is
    ''' marshalled as a fixed 32-character buffer in the same character width as the Auto-declared
    ''' waveOutGetDevCaps.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure WAVEOUTCAPS
        Public wMid As Short
        Public wPid As Short
        Public vDriverVersion As Integer
        <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=32)> Public szPname As String
        Public dwFormats As Integer
        Public wChannels As Short
        Public wReserved1 As Short
        Public dwSupport As Integer
    End Structure

    ''' <summary>
    ''' Shared by all INI helpers; each of them resets its INIFile path before use, so no other code
    ''' needs to set it.
    ''' </summary>
    Public giniFile As CiniFile = New CiniFile

    ''' <summary>
    ''' Gets the device count from clsMP.WaveOutDevs, queries each zero-based ID with
    ''' waveOutGetDevCaps, and records the ID and name in a new wave_info. Zero devices yields an
    ''' empty collection. Any exception shows a message box and returns Nothing, so callers must
    ''' handle both cases.
    ''' </summary>
    Public Function GetWavDevices() As Collection

        Dim count As Integer
        Dim c As Integer
        Dim info As WAVEOUTCAPS
        Dim cError As Integer

        Dim dev_list As New Collection

        Try

            GetWavDevices = Nothing

            Dim i As Long, m As wave_info

            i = clsMP.WaveOutDevs

            ' The loop tests its condition only after the body runs. Without this guard, a count
            ' of 0 would start at c = 0, step to 1, and never meet the exit test c = i.
            If i > 0 Then
                Do
                    ' Clears the structure so a name from the previous device cannot remain in it
                    ' before the call fills it.
                    info = Nothing
                    cError = waveOutGetDevCaps(c, info, Marshal.SizeOf(info))

                    m = New wave_info
                    ' c starts at the Integer default of 0, so the stored IDs are the same 0-based
                    ' indices passed to the native call.
                    m.DeviceID = c
                    m.DeviceName = info.szPname
                    dev_list.Add(m)

                    c = c + 1

                Loop While c <> i
            End If

            GetWavDevices = dev_list

        Catch ex As Exception
            MsgBox("Error in GetWavDevices list: " & ex.Message)
            GetWavDevices = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Normalises both the requested name and each stored name by trimming, lowercasing and cutting
    ''' to 23 characters, then returns the DeviceID of the first equal entry. For example, "Speakers
    ''' (USB Audio Device)" and "Speakers (USB Audio Dev 2)" both become "speakers (usb audio dev",
    ''' so whichever comes first in gWaveDevices wins. No match, an empty name, or an exception all
    ''' return 0, which is the same value as device ID 0.
    ''' </summary>
    Public Function GetWaveID(device_name As String) As Integer

        Dim ff As String = ""
        Dim ssKey As String
        Dim ssFile As String
        Dim jj As Integer = 0
        Dim ssWaveDevice As String = ""
        Dim ssDeviceName As String = ""
        Try

            ' A Nothing argument throws here. The empty Catch absorbs it, and the function falls
            ' through to Return 0.
            ssWaveDevice = device_name.Trim.ToLower

            If ssWaveDevice Is Nothing Then Return 0
            If Len(ssWaveDevice) = 0 Then Return 0

            If Len(ssWaveDevice) > 23 Then ssWaveDevice = Microsoft.VisualBasic.Left(ssWaveDevice, 23)

            For Each wi As wave_info In gWaveDevices

                If wi.DeviceName Is Nothing Then Continue For
                ssDeviceName = wi.DeviceName.Trim.ToLower
                If ssDeviceName Is Nothing Then Continue For
                If Len(ssDeviceName) < 1 Then Continue For

                If Len(ssDeviceName) > 23 Then ssDeviceName = Left(ssDeviceName, 23)

                If ssWaveDevice = ssDeviceName Then
                    Return wi.DeviceID
                End If

                jj = jj + 1
            Next

        Catch ex As Exception

        End Try

        Return 0


    End Function

    ''' <summary>
    ''' Writes every setting into the section "&lt;lowercased instance&gt;-Settings". For example,
    ''' instance "Kitchen" uses "kitchen-Settings". A blank instance name is first replaced by
    ''' "default" in gInstanceName itself. Each write happens in order, so an exception stops only
    ''' the writes after it. Because the two player volumes are written last, a missing player loses
    ''' only those keys.
    ''' </summary>
    Public Sub SaveSettings()

        Dim ff As String = ""
        Dim ssInst As String = ""

        Try

            If (Microsoft.VisualBasic.Len(gInstanceName.Trim) = 0) Then
                gInstanceName = "default"
            End If
            ssInst = gInstanceName.Trim.ToLower

            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gAudioMute", Convert.ToString(gAudioMute))
            ' Stored as an Int32 so the INI value is the enum's number, matching the numeric
            ' default RestoreInstance reads.
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gLastListeningMode", Convert.ToInt32(gLastListeningMode))
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gAutoConnect", gAutoConnect)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gConnectLocal", gConnectLocal)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gServer", gServer)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gPortNumber", gPortNumber)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gTTSDevice", gTTSDevice)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gTTSVoice", gTTSVoice)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gTTSSpeed", Convert.ToString(gTTSSpeed))
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gIsListening", gIsListening)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gSpeakFalseVR", gSpeakFalseVR)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gVREnabled", gVREnabled)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gAutoConnectTimeout", gAutoConnectTimeout)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gTTSVolume", gTTSVolume)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gSpeakBalloon", gSpeakBalloon)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gStartMinimized", gStartMinimized)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gAttentionPhrase", gAttentionPhrase)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gYesPhrase", gYesPhrase)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gNoPhrase", gNoPhrase)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gDoNotUnderstand", gDoNotUnderstand)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gAttentionAckPhrase", gAttentionAckPhrase)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gIgnorePhrase", gIgnorePhrase)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gIgnoreAckPhrase", gIgnoreAckPhrase)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "lMainLeft", lMainLeft)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "lMainTop", lMainTop)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "lMainWidth", lMainWidth)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "lMainHeight", lMainHeight)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gCommandTimeout", gCommandTimeout)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gConnectionUser", gConnectionUser)
            ff = ""
            ' The password passes through EReal and then EncodeHexUTF8. RestoreInstance
            ' hex-decodes it and sends it to DReal when the decoded text starts with "CLIENT";
            ' otherwise it decrypts it.
            ff = CAPI2.Spkr_Connect.EReal(gConnectionPassword)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gConnectionPassword", EncodeHexUTF8(ff))
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gShowMediaControls", gShowMediaControls)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "WaveVolume", gWavePlayer.VolumeGet)
            SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "MediaVolume", gMediaPlayer.VolumeGet)

        Catch ex As Exception
            MsgBox("Error saving settings: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Forms the instance name by appending each non-blank command-line argument after a space,
    ''' then trimming. For example, args My and Room give " My Room", which becomes "My Room". Only
    ''' spaces, ASCII digits and ASCII letters are kept, so "Den-2!" becomes "Den2" and a notice is
    ''' shown. With no arguments, gInstanceName stays "Default" and the "default" section is loaded.
    ''' </summary>
    Public Sub RestoreSettings()
        Dim i As Integer
        Dim ss As String = ""
        Dim ssConvert As String = ""
        Dim ssIn As String
        Try
            gInstanceName = "Default"

            ssIn = ""
            For Each single_string As String In My.Application.CommandLineArgs
                If single_string Is Nothing Then Continue For
                If String.IsNullOrEmpty(single_string.Trim) Then
                    ssIn = single_string
                Else
                    ssIn = ssIn & " " & single_string
                End If

            Next

            If Not String.IsNullOrEmpty(ssIn.Trim) Then
                ss = ssIn.Trim
                'Check for invalid charaters in the instance name...
                For i = 1 To Len(ss)
                    ' Asc returns the character code, and the cases below are the ASCII ranges for
                    ' space, 0-9, A-Z and a-z. Every other code is dropped.
                    Select Case Asc(Mid(ss, i, 1))

                        Case 32 ' space
                            ssConvert = ssConvert & Mid(ss, i, 1)

                        Case 48 To 57 '0-9
                            ssConvert = ssConvert & Mid(ss, i, 1)

                        Case 65 To 90 'A-Z
                            ssConvert = ssConvert & Mid(ss, i, 1)

                        Case 97 To 122 'a-z
                            ssConvert = ssConvert & Mid(ss, i, 1)

                        Case Else

                    End Select

                Next

                If ss <> ssConvert Then
                    MsgBox("The instance name specified contained invalid characters.  Only letters, numbers, and a space are allowed for the instance name.  The instance name was changed to " & ssConvert & ".", MsgBoxStyle.Information, "Instance Name Error")
                End If

                ' If every character was removed, gInstanceName becomes empty, and RestoreInstance
                ' maps the empty name to the "default" section.
                gInstanceName = ssConvert

                RestoreInstance(ssConvert)
            Else
                RestoreInstance("default")

            End If

        Catch ex As Exception
            MsgBox("Error restoring settings for instance " & gInstanceName & ": " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Loads one instance's settings from its lowercased "-Settings" section. GetINISetting returns
    ''' strings, and the implicit conversions to Boolean or Integer throw on unconvertible text. The
    ''' Catch then shows a message, and every setting after the failing one keeps its previous
    ''' value.
    ''' </summary>
    Public Sub RestoreInstance(inst As String)

        Dim ssKey As String = ""
        Dim L_Pass As String
        Dim ssInst As String = ""

        Try

            If Len(inst.Trim) = 0 Then
                ssInst = "default"
            Else
                ssInst = inst.Trim.ToLower
            End If


            ' A missing key reads as "True". The first run therefore writes gFirstTime False and
            ' seeds the phrase keys, so the reads below find them.
            gFirstTime = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gFirstTime", "True")
            If gFirstTime Then
                gFirstTime = False
                SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gFirstTime", gFirstTime)
                SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gAttentionPhrase", "computer")
                SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gYesPhrase", "+yes ?please")
                SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gNoPhrase", "+no ?thank ?you")
                SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gDoNotUnderstand", "I don't understand")
                SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gAttentionAckPhrase", "yes sire")
                SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gIgnorePhrase", "good bye")
                SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gIgnoreAckPhrase", "good bye")
            End If
            gAudioMute = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gAudioMute", "False")
            gLastListeningMode = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gLastListeningMode", 0)
            gAutoConnect = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gAutoConnect", "True")
            gConnectLocal = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gConnectLocal", "True")
            gServer = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gServer", "")
            gPortNumber = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gPortNumber", "10401")
            gIsListening = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gIsListening", "False")
            gSpeakFalseVR = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gSpeakFalseVR", "True")
            gVREnabled = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gVREnabled", "True")
            gTTSVoice = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gTTSVoice", "Microsoft Mary")
            gTTSDevice = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gTTSDevice", "")
            ' Val is used here so text such as "75abc" yields 75 and non-numeric text yields 0,
            ' instead of throwing as the implicit conversions do.
            gTTSSpeed = Val(GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gTTSSpeed", 0))
            gAutoConnectTimeout = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gAutoConnectTimeout", 30)
            gTTSVolume = Val(GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gTTSVolume", "75"))
            gSpeakBalloon = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gSpeakBalloon", "True")
            ' Trimmed before the Boolean conversion so a value stored as " True " still converts.
            gStartMinimized = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gStartMinimized", "False").Trim
            gAttentionPhrase = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gAttentionPhrase", "")
            gYesPhrase = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gYesPhrase", "+yes ?please")
            gNoPhrase = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gNoPhrase", "+no ?thank ?you")
            gDoNotUnderstand = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gDoNotUnderstand", "I don't understand")
            gAttentionAckPhrase = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gAttentionAckPhrase", "")
            gIgnorePhrase = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gIgnorePhrase", "")
            gIgnoreAckPhrase = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gIgnoreAckPhrase", "")

            ssKey = ""
            ' A blank stored password leads to the in-memory password "default". Otherwise the hex
            ' is decoded and sorted by its prefix. The decrypted branch immediately rewrites the
            ' key in the form SaveSettings produces.
            L_Pass = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gConnectionPassword", "")
            If L_Pass.Trim = "" Then
                ssKey = "default"
            Else

                L_Pass = DecodeHex(L_Pass)
                If L_Pass.ToUpper.StartsWith("CLIENT") Then
                    'V1, non-encrypted.
                    ssKey = CAPI2.Spkr_Connect.DReal(L_Pass)
                Else
                    'V2, encrypted.
                    ssKey = CryptoAPI.DecryptData(L_Pass, "ENCRYPTION_KEY_PLACEHOLDER")
                    Dim ks As String = ""
                    ks = CAPI2.Spkr_Connect.EReal(ssKey)
                    SaveINISetting("HomeSeer Speaker", ssInst & "-Settings", "gConnectionPassword", EncodeHexUTF8(ks))
                End If
            End If
            gConnectionPassword = ssKey
            ' A missing key leaves the user name as "default".
            gConnectionUser = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gConnectionUser", "default")

            lMainLeft = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "lMainLeft", "56")
            lMainTop = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "lMainTop", "68")
            lMainWidth = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "lMainWidth", "600")
            lMainHeight = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "lMainHeight", "407")
            gCommandTimeout = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gCommandTimeout", 30)
            ' The Boolean default is passed to the String parameter as "False" and converted back
            ' on assignment.
            gShowMediaControls = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "gShowMediaControls", False)
            gWaveVolume = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "WaveVolume", 50)
            gMediaVolume = GetINISetting("HomeSeer Speaker", ssInst & "-Settings", "MediaVolume", 50)

        Catch ex As Exception
            MsgBox("Error restoring configuration for instance " & ssInst & ": " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The file is first truncated to zero bytes because opening it in Binary mode does not shorten
    ''' it. Without that step, writing shorter data would leave old trailing bytes. On Error Resume
    ''' Next makes every failure silent, and the remaining statements still run.
    ''' </summary>
    Public Sub SaveToFile(ByRef fname As String, ByRef data As String)
        On Error Resume Next

        Dim file As Short = FreeFile()
        System.IO.File.WriteAllBytes(fname, New Byte() {})
        FileOpen(file, fname, OpenMode.Binary, OpenAccess.Write)
        FilePut(file, data)
        FileClose(file)

    End Sub

    ''' <summary>
    ''' CType turns the value into its string form, so Booleans are stored as "True"/"False" and
    ''' numbers as digits. The first argument is not used. The target is always Speaker.ini in the
    ''' startup folder, and all errors are ignored.
    ''' </summary>
    Public Sub SaveINISetting(ByRef loc_Renamed As String, ByRef section As String, ByRef key As String, ByVal Value As Object)

        Dim s As String = ""

        On Error Resume Next            ' ignore errors
        s = CType(Value, String)      ' convert to a string
        giniFile.INIFile = Application.StartupPath & "\Speaker.ini"

        giniFile.WriteFile(section, key, s)

    End Sub

    ''' <summary>
    ''' An empty result, whether the key is missing or stored empty, is replaced by the given
    ''' default. On an exception it shows a message naming the caller's first argument, section and
    ''' key, and returns "". Callers that convert that "" to Boolean or Integer will then fail
    ''' inside their own Try.
    ''' </summary>
    Public Function GetINISetting(ByRef loc_Renamed As String, ByRef section As String, ByRef key As String, Optional ByRef default_Renamed As String = "") As String

        Dim tmp As String = ""

        Try
            giniFile.INIFile = Application.StartupPath & "\Speaker.ini"
            tmp = giniFile.GetFile(section, key)


            If tmp = "" Then tmp = default_Renamed

            GetINISetting = tmp
        Catch ex As Exception
            MsgBox("Error with GetINISetting for " & loc_Renamed & ", Sec:" & section & ", Key:" & key & ": " & ex.Message)
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' Emits the UTF-8 preamble followed by each UTF-8 byte of the text as two uppercase hex
    ''' digits. For example, "Ab" becomes "EFBBBF4162". Empty or Nothing input returns "" before the
    ''' culture is changed, so there is nothing to restore in that case.
    ''' </summary>
    Public Function EncodeHexUTF8(ByRef txt As String, Optional culture As CultureInfo = Nothing) As String
        Dim prevCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
        If String.IsNullOrEmpty(txt) Then Return ""
        If Not IsNothing(culture) Then Thread.CurrentThread.CurrentCulture = culture
        Dim st As New System.Text.StringBuilder
        Dim b() As Byte = Text.Encoding.UTF8.GetPreamble
        For Each b1 As Byte In b
            st.Append(Hex(b1).PadLeft(2, "0"c))
        Next
        Dim c() As Byte = System.Text.Encoding.UTF8.GetBytes(txt)
        For Each b1 As Byte In c
            st.Append(Hex(b1).PadLeft(2, "0"c))
        Next
        Thread.CurrentThread.CurrentCulture = prevCulture

        Return st.ToString

    End Function
    ''' <summary>
    ''' Text starting with the 16-character marker goes to DecodeHexW. Other text is read as hex
    ''' pairs. If the first three bytes equal the UTF-8 preamble, the rest is decoded as UTF-8;
    ''' otherwise the whole array uses Encoding.Default. "EFBBBF4162" gives bytes EF BB BF 41 62,
    ''' which decode to "Ab", reversing EncodeHexUTF8.
    ''' </summary>
    Public Function DecodeHex(ByRef txt As String, Optional culture As CultureInfo = Nothing) As String
        On Error Resume Next
        If String.IsNullOrEmpty(txt) Then Return ""
        'Check the first 16 charaters.  If it has unicode markers, use the unicode function...
        If Len(txt) > 15 Then
            If Left(txt, 16) = "FF00FF11FF22FFAA" Then
                Return DecodeHexW(txt, culture)
            End If
        End If

        Dim st As String = ""
        ' The upper bound comes from Double division converted to Integer. For 10 hex digits, (10
        ' - 2) / 2 = 4, giving indices 0 to 4, which is 5 bytes.
        Dim b(0 To (Len(txt) - 2) / 2) As Byte
        Dim prevCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
        If Not IsNothing(culture) Then Thread.CurrentThread.CurrentCulture = culture

        ' i steps through odd positions 1, 3, 5 and so on, and (i - 1) / 2 maps them to bytes 0,
        ' 1, 2 and so on. Under On Error Resume Next, a non-hex pair leaves its byte at 0.
        For i As Integer = 1 To Len(txt) - 1 Step 2
            b((i - 1) / 2) = System.Convert.ToByte(Mid(txt, i, 2), 16)
        Next
        'Check the first bytes for the UTF preamble in case it was encoded weird.
        If b.Length > 2 Then
            If b(0) = Text.Encoding.UTF8.GetPreamble(0) AndAlso _
                b(1) = Text.Encoding.UTF8.GetPreamble(1) AndAlso _
                b(2) = Text.Encoding.UTF8.GetPreamble(2) Then
                st = Text.Encoding.UTF8.GetString(b, 3, b.Length - 3)
            Else
                st = Text.Encoding.Default.GetString(b)
            End If
        Else
            st = Text.Encoding.Default.GetString(b)
        End If

        Thread.CurrentThread.CurrentCulture = prevCulture
        Return st

    End Function

    ''' <summary>
    ''' After the 16-character marker, each group of four hex digits becomes one UTF-16 code unit
    ''' through ChrW. For example, the marker followed by "00410062" gives "Ab". It throws
    ''' ArgumentException for Nothing, a wrong prefix, or a total length that is not a multiple of
    ''' 4.
    ''' </summary>
    Private Function DecodeHexW(ByRef txt As String, Optional culture As CultureInfo = Nothing) As String
        Dim i As Integer
        Dim rcs As New Classes.clsString
        Dim prevCulture As CultureInfo = Thread.CurrentThread.CurrentCulture

        If Not IsNothing(culture) Then Thread.CurrentThread.CurrentCulture = culture

        If txt Is Nothing Then
            Throw New ArgumentException("Invalid (null) value passed", "txt")
        End If
        If Left(txt, 16) <> "FF00FF11FF22FFAA" Then
            Throw New ArgumentException("Invalid Encoding", "txt")
        End If
        If Len(txt) Mod 4 <> 0 Then
            Throw New ArgumentException("Invalid encoded string length", "txt")
        End If

        Dim v As Integer
        ' The loop starts at position 17, the first character after the marker, and reads 4
        ' characters at a time.
        For i = 17 To Len(txt) - 1 Step 4
            v = System.Convert.ToInt32(Mid(txt, i, 4), 16)
            rcs.Add(ChrW(v).ToString)
        Next
        Thread.CurrentThread.CurrentCulture = prevCulture

        DecodeHexW = rcs.value

    End Function

    ''' <summary>
    ''' Parses the text as base-16 into a 32-bit signed value: "FF" gives 255, and "FFFFFFFF" gives
    ''' -1 because of two's complement. Any parse failure returns 0.
    ''' </summary>
    Public Function HexToDec(ByRef sHex As String) As Integer
        ' Convert the hex string to a decimal.
        Try
            Dim li As Integer = System.Convert.ToInt32(sHex, 16)
            HexToDec = li
        Catch
            HexToDec = 0
        End Try
        ' Return the value from the Function.
        Return HexToDec
    End Function


End Module
