Imports System.IO
Imports System.Threading
Imports HomeSeerAPI

''' <summary>
''' The phone system: the parent of the phone lines (hspLine, one per configured modem), the
''' address book and the voice mailboxes (Shared, one set for the program), and the settings common
''' to all lines. Created by SC_main.StartUp_HSPhone: New, PreInit (settings, data), Init (lines).
''' </summary>
Public Class PhoneApp

    Public Shared gExePath As String = ""
    Public Shared hs As hsapplication
    ''' <summary>clsContact items keyed "K" &amp; Ref.</summary>
    Public Shared AddressBook As New Collection
    ''' <summary>clsMailbox items keyed by username.</summary>
    Public Shared MailBoxes As New Collection

    ''' <summary>The phone settings file in Config (the name the phone pages read it under).</summary>
    Friend Const PHONE_INI As String = "HSPhone.ini"

    ''' <summary>The lines, index 0 up; Nothing until Init has created them.</summary>
    Public gModems() As hspLine
    ''' <summary>The names of the phone devices found in the system; Nothing when there are none.</summary>
    Public gAvailableModems() As String
    Public ghsp As hsp
    Public gDataBases As ClsPhoneData

    Public gMessagesPath As String = ""
    Public gCustomLabel(2) As String
    Public gLocalAC As String = ""
    Public g10DigitDialing As Boolean
    Public gMessagePlaybackHost As String = ""
    Public gMaxRecordTime As Integer = 120
    Public gMinRecordTime As Integer = 2
    Public gExtExitPhrase As String = "thank you for calling, good bye"
    Public gSortByTimeAscending As Boolean
    Public gEmailFrom As String = ""
    Public gEmailSubj As String = ""
    Public gEmailBody As String = ""
    ''' <summary>The names of the phone events (1-based), in the order of hspLine.event_values.</summary>
    Public gEventNames As New Collection

    Private ReadOnly mLinesLock As New Object

    Public Sub New()
        gCustomLabel(1) = "Custom 1"
        gCustomLabel(2) = "Custom 2"
    End Sub

    ''' <summary>The number of phone lines that are running.</summary>
    Public ReadOnly Property NumLines As Integer
        Get
            If gModems Is Nothing Then Return 0
            Return gModems.Length
        End Get
    End Property

#Region "Lines"
    ''' <summary>The index in gModems of the line with this line number, or -1.</summary>
    Public Function LineIndex(ByVal line_number As Integer) As Integer
        If gModems Is Nothing Then Return -1
        For i As Integer = 0 To gModems.Length - 1
            If gModems(i) IsNot Nothing AndAlso gModems(i).gLineNumber = line_number Then Return i
        Next
        Return -1
    End Function

    Public Function GetLineRef(ByVal line_number As Integer) As hspLine
        Dim i As Integer = LineIndex(line_number)
        If i < 0 Then Return Nothing
        Return gModems(i)
    End Function

    Public Function GetLineRef(ByVal line_name As String) As hspLine
        If gModems Is Nothing Then Return Nothing
        For Each l As hspLine In gModems
            If l IsNot Nothing AndAlso String.Compare(l.gLineName, line_name, True) = 0 Then Return l
        Next
        Return Nothing
    End Function

    ''' <summary>The line number of the line that uses this phone device, or -1.</summary>
    Public Function GetLineNumber(ByVal modem_name As String) As Integer
        If gModems Is Nothing Then Return -1
        For Each l As hspLine In gModems
            If l IsNot Nothing AndAlso String.Compare(l.gModemName, modem_name, True) = 0 Then Return l.gLineNumber
        Next
        Return -1
    End Function

    ''' <summary>The line number of the line at this index.</summary>
    Public Function LineNumber(ByVal index As Integer) As Integer
        If gModems Is Nothing OrElse index < 0 OrElse index >= gModems.Length Then Return 0
        Return gModems(index).gLineNumber
    End Function

    ''' <summary>The name of the line at this index.</summary>
    Public Function LineName(ByVal index As Integer) As String
        If gModems Is Nothing OrElse index < 0 OrElse index >= gModems.Length Then Return ""
        Return gModems(index).gLineName
    End Function

    ''' <summary>The device type of the line with this line number.</summary>
    Public Function ModemType(ByVal line_number As Integer) As hspenum_modemtypes
        Dim l As hspLine = GetLineRef(line_number)
        If l Is Nothing Then Return hspenum_modemtypes.STANDARD
        Return l.gModemType
    End Function
#End Region

#Region "Messages"
    ''' <summary>A new message, dated now, with an unused file name (no folder) in gMessagesPath.</summary>
    Public Function NewMessageFilename() As clsMessageFile
        Dim stamp As String = Format(Now, "yyyyMMdd_HHmmss")
        Dim n As Integer = 0
        Dim fname As String
        Do
            fname = "msg_" & stamp & If(n > 0, "_" & n.ToString, "") & ".wav"
            n += 1
        Loop While File.Exists(gMessagesPath & fname) OrElse FindMessage(fname) IsNot Nothing
        Dim m As New clsMessageFile
        m.FileName = fname
        m.mdate = Now
        Return m
    End Function

    ''' <summary>The message whose file name (with or without the messages folder) matches, or Nothing.</summary>
    Public Function FindMessage(ByVal fname As String) As clsMessageFile
        If fname Is Nothing Then Return Nothing
        Dim key As String = Path.GetFileName(fname.Replace("\", "/")).ToLower
        For Each mb As clsMailbox In MailBoxes
            If mb.messages Is Nothing Then Continue For
            For Each m As clsMessageFile In mb.messages
                If m.FileName IsNot Nothing AndAlso Path.GetFileName(m.FileName.Replace("\", "/")).ToLower = key Then Return m
            Next
        Next
        Return Nothing
    End Function

    Public Sub MarkAsRead(ByVal fname As String)
        Dim m As clsMessageFile = FindMessage(fname)
        If m Is Nothing Then Exit Sub
        m.HasBeenRead = True
        SaveMailboxes()
    End Sub

    ''' <summary>Removes the message from its mailbox and deletes its file (.wav and .mp3).</summary>
    Public Sub MBDeleteMessage(ByVal fname As String)
        Dim key As String = Path.GetFileName(fname.Replace("\", "/")).ToLower
        For Each mb As clsMailbox In MailBoxes
            If mb.messages Is Nothing Then Continue For
            For i As Integer = mb.messages.Count To 1 Step -1
                Dim m As clsMessageFile = CType(mb.messages(i), clsMessageFile)
                If m.FileName IsNot Nothing AndAlso Path.GetFileName(m.FileName.Replace("\", "/")).ToLower = key Then
                    mb.messages.Remove(i)
                    For Each ext As String In New String() {".wav", ".mp3"}
                        Dim f As String = gMessagesPath & Path.GetFileNameWithoutExtension(key) & ext
                        Try
                            If File.Exists(f) Then File.Delete(f)
                        Catch ex As Exception
                            log("Error", "Deleting message file " & f & ": " & ex.Message)
                        End Try
                    Next
                End If
            Next
        Next
        SaveMailboxes()
    End Sub

    Public Sub SaveMailboxes()
        If gDataBases IsNot Nothing Then gDataBases.SaveMailboxes()
    End Sub

    Public Sub SaveAddressBook()
        If gDataBases IsNot Nothing Then gDataBases.SaveAddressBook()
    End Sub
#End Region

#Region "Events, announcements"
    ''' <summary>Logs a phone message under the given type.</summary>
    Public Sub log(ByVal mtype As String, ByVal msg As String)
        WriteMon(mtype, msg, "", 0, "", 0, True)
    End Sub

    ''' <summary>Speaks text on the line with this line number (waiting for the end if wait is set).</summary>
    Public Sub Speak(ByVal line_number As Integer, ByVal txt As String, ByVal wait As Boolean)
        Dim l As hspLine = GetLineRef(line_number)
        If l Is Nothing Then
            log("Warning", "Speak: no phone line " & line_number.ToString)
            Exit Sub
        End If
        l.Speak(txt)
        If wait Then l.SpeakWait()
    End Sub
#End Region

#Region "Start, stop, configuration"
    ''' <summary>Makes the phone folders (messages, Config) and loads the address book and the mailboxes.</summary>
    Public Sub PreInit()
        gMessagesPath = PhoneUtil.OsPath(gExePath & "\Data\HSPhone\Messages\")
        Try
            If Not Directory.Exists(gMessagesPath) Then Directory.CreateDirectory(gMessagesPath)
            If Not Directory.Exists(PhoneUtil.OsPath(gExePath & "\Config")) Then Directory.CreateDirectory(PhoneUtil.OsPath(gExePath & "\Config"))
        Catch ex As Exception
            log("Error", "Creating the messages folder " & gMessagesPath & ": " & ex.Message)
        End Try
        gEventNames.Clear()
        For Each n As String In New String() {"First Ring External", "Each Ring External", "Caller ID Available", "On Connection External", "On Connection Internal", "On Any Message Left", "On Any Messages Read", "Off Hook", "On Hook", "On Call End", "DTMF Detected", "Dialed Number"}
            gEventNames.Add(n)
        Next
        gDataBases = New ClsPhoneData
        gDataBases.gExePath = gExePath
        gDataBases.Init(Me)
        gDataBases.LoadAddressBook()
        gDataBases.LoadMailboxes()
    End Sub

    ''' <summary>
    ''' Creates and starts the configured lines. Line n (1 to 9) is configured by the key "Line" &amp; n
    ''' of the [HSPhone] section of the phone settings file, which names the line's own section;
    ''' that section holds the line's settings under the names of its fields (gModemName,
    ''' gModemType, gNumRings ...) and the device's control port (ControlPort, 0 = any free port).
    ''' </summary>
    Public Sub Init()
        ReadSettings()
        ' The devices the program can drive: the PCI voice card and the USB phone-line box.
        gAvailableModems = New String() {"hspci", "hiphone"}
        Dim lines As New List(Of hspLine)
        For n As Integer = 1 To 9
            Dim section As String = Setting("HSPhone", "Line" & n.ToString, "")
            If section = "" Then Continue For
            Try
                Dim l As New hspLine
                l.gLineNumber = n
                l.gLineName = section
                LoadLineSettings(l, section)
                l.gLineNumber = n
                l.SetParent(Me)
                SyncLock mLinesLock
                    lines.Add(l)
                    gModems = lines.ToArray()
                End SyncLock
                If Not l.OpenDevice(CInt(Val(Setting(section, "ControlPort", "0")))) Then
                    log("Error", "Phone line " & n.ToString & " (" & section & ") could not open its device " & l.gModemName)
                End If
            Catch ex As Exception
                log("Error", "Starting phone line " & n.ToString & " (" & section & "): " & ex.Message)
            End Try
        Next
        log("Startup", "Phone lines running: " & NumLines.ToString)
    End Sub

    ''' <summary>Stops every line and saves the data.</summary>
    Public Sub ShutDown()
        Dim lines() As hspLine
        SyncLock mLinesLock
            lines = gModems
            gModems = Nothing
        End SyncLock
        If lines IsNot Nothing Then
            For Each l As hspLine In lines
                Try
                    l.CloseLine()
                Catch ex As Exception
                    log("Error", "Stopping phone line " & l.gLineName & ": " & ex.Message)
                End Try
            Next
        End If
        SaveMailboxes()
        SaveAddressBook()
    End Sub

    ''' <summary>
    ''' Events, devices or the address book have changed: each line builds its voice command
    ''' grammars again when it next loads them.
    ''' </summary>
    Public Sub ConfigChange()
        If gModems Is Nothing Then Exit Sub
        For Each l As hspLine In gModems
            If l IsNot Nothing Then l.OnHSEventsChange()
        Next
    End Sub

    ''' <summary>
    ''' Raises a phone event (hspLine.event_values) of a line: the events with a phone trigger that
    ''' matches it (EvTrig_PHONE.EventCheck_From_hspLine, then the rest of their trigger group) run.
    ''' data is the digits entered or the number dialed.
    ''' </summary>
    Public Sub PhoneEvent(ByVal line_number As Integer, ByVal ev As hspLine.event_values, Optional ByVal data As String = "")
        If data Is Nothing Then data = ""
        Dim evName As String = ev.ToString
        If CInt(ev) + 1 >= 1 AndAlso CInt(ev) + 1 <= gEventNames.Count Then evName = CStr(gEventNames(CInt(ev) + 1))
        log("Phone Line " & line_number.ToString, "Phone event: " & evName & If(data <> "", " (" & data & ")", ""))
        Try
            Dim evlist As List(Of Classes.EventClass) = EventManager.GetEventsWithTrigger(Classes.TRIGGER_TYPE.TYPE_PHONE)
            If evlist Is Nothing Then Exit Sub
            For Each e As Classes.EventClass In evlist
                If e Is Nothing Then Continue For
                If e.MiscCheck(Classes.evMISC.DISABLED) Then Continue For
                If Not e.RetriggerChkOK(Now) Then Continue For
                Dim etA() As Classes.EvTrig_BASE = e.Triggers.GetAllMains
                If etA Is Nothing Then Continue For
                For Each t As Classes.EvTrig_BASE In etA
                    Dim pt As Classes.EvTrig_PHONE = TryCast(t, Classes.EvTrig_PHONE)
                    If pt Is Nothing OrElse Not pt.TriggerConfigured Then Continue For
                    If pt.EventCheck_From_hspLine(line_number, ev, data) AndAlso TriggerEval_REMAINING(Now, e, pt.TriggerGroupID) Then
                        EventEnqueue(e, "Phone: " & evName & " on line " & line_number.ToString, Now, "", line_number, data)
                        Exit For
                    End If
                Next
            Next
        Catch ex As Exception
            log("Error", "Checking the phone triggers for " & evName & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>Shows a caller pop-up message on the speaker clients (speaker_app names one, "" all).</summary>
    Public Sub popup_message(ByVal msg As String, ByVal speaker_app As String)
        log("Phone", msg)
        Try
            If hs IsNot Nothing Then hs.SendMessage(msg, If(speaker_app, ""), True)
        Catch ex As Exception
            log("Error", "Sending the caller pop-up: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Caller information of an incoming call on a line: the call is added to the log of calls
    ''' (Data\HSPhone\Callers.log, which the call log page reads) and kept as the last caller of the
    ''' line and of all lines ([LastCaller] and [LastCaller-n] of the phone settings). The name kept
    ''' is the address book's when the caller was found there (last/first/company), else the
    ''' caller-id name.
    ''' </summary>
    Public Sub call_info(ByVal number As String, ByVal name As String, ByVal line_number As Integer, ByVal last As String, ByVal first As String, ByVal company As String)
        If number Is Nothing Then number = ""
        If name Is Nothing Then name = ""
        Dim book As String = (If(first, "").Trim & " " & If(last, "").Trim).Trim
        If book = "" Then book = If(company, "").Trim
        Dim shown As String = If(book <> "", book, name)
        Dim logName As String = If(name <> "", name, book)
        Try
            IO.File.AppendAllText(PhoneUtil.OsPath(gExePath & "\Data\HSPhone\Callers.log"), Date.Now.ToString & " ~!~Caller ID~!~Line " & line_number.ToString & " Number: " & number & " Name: " & logName & vbCrLf)
        Catch ex As Exception
            log("Error", "Writing to the callers log: " & ex.Message)
        End Try
        Dim ctime As String = Date.Now.ToString
        For Each section As String In New String() {"LastCaller", "LastCaller-" & line_number.ToString}
            SaveSettingWithFile(section, "CIDName", System.Web.HttpUtility.UrlEncode(shown), PHONE_INI)
            SaveSettingWithFile(section, "CIDNumber", System.Web.HttpUtility.UrlEncode(number), PHONE_INI)
            SaveSettingWithFile(section, "CallTime", System.Web.HttpUtility.UrlEncode(ctime), PHONE_INI)
        Next
        log("Phone Line " & line_number.ToString, "Incoming call from " & shown & " " & number)
    End Sub
#End Region

#Region "Settings"
    Private Shared Function Setting(ByVal section As String, ByVal key As String, ByVal defaultValue As String) As String
        Return GetSettingWithFile("", section, key, defaultValue, PHONE_INI)
    End Function

    ''' <summary>The settings common to all lines ([HSPhone] of the phone settings); missing keys keep their defaults.</summary>
    Private Sub ReadSettings()
        gLocalAC = Setting("HSPhone", "gLocalAC", gLocalAC)
        g10DigitDialing = CBool(Setting("HSPhone", "g10DigitDialing", g10DigitDialing.ToString))
        gMaxRecordTime = CInt(Val(Setting("HSPhone", "gMaxRecordTime", gMaxRecordTime.ToString)))
        gMinRecordTime = CInt(Val(Setting("HSPhone", "gMinRecordTime", gMinRecordTime.ToString)))
        gExtExitPhrase = Setting("HSPhone", "gExtExitPhrase", gExtExitPhrase)
        gSortByTimeAscending = CBool(Setting("HSPhone", "gSortByTimeAscending", gSortByTimeAscending.ToString))
        gEmailFrom = Setting("HSPhone", "gEmailFrom", gEmailFrom)
        gEmailSubj = Setting("HSPhone", "gEmailSubj", gEmailSubj)
        gEmailBody = Setting("HSPhone", "gEmailBody", gEmailBody)
        gMessagePlaybackHost = Setting("HSPhone", "gMessagePlaybackHost", gMessagePlaybackHost)
        gCustomLabel(1) = Setting("HSPhone", "gCustomLabel1", gCustomLabel(1))
        gCustomLabel(2) = Setting("HSPhone", "gCustomLabel2", gCustomLabel(2))
    End Sub

    ''' <summary>
    ''' Reads a line's settings from its section: every setting of a line (the fields of
    ''' clsLineWork) that the section holds is given to the line's field of that name. Enum values
    ''' may be written as names or numbers.
    ''' </summary>
    Private Shared Sub LoadLineSettings(ByVal l As hspLine, ByVal section As String)
        For Each f As Reflection.FieldInfo In GetType(Classes.clsLineWork).GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
            Dim target As Reflection.FieldInfo = GetType(hspLine).GetField(f.Name, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
            If target Is Nothing Then Continue For
            Dim raw As String = Setting(section, f.Name, "")
            If raw = "" Then Continue For
            Try
                Dim t As Type = target.FieldType
                If t.IsEnum Then
                    target.SetValue(l, [Enum].Parse(t, raw.Trim, True))
                ElseIf t Is GetType(Boolean) Then
                    target.SetValue(l, CBool(raw.Trim))
                ElseIf t Is GetType(Integer) Then
                    target.SetValue(l, CInt(Val(raw)))
                Else
                    target.SetValue(l, raw)
                End If
            Catch ex As Exception
                WriteMon("Error", "Phone line " & section & ": setting " & f.Name & "=" & raw & " is not valid", "", 0, "", 0, True)
            End Try
        Next
    End Sub
#End Region

End Class
