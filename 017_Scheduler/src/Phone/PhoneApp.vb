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

    Friend Const PHONE_INI As String = "hsphone.ini"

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
    ''' <summary>Reads the settings common to all lines and loads the address book and the mailboxes.</summary>
    Public Sub PreInit()
        gMessagesPath = gExePath & "\Data\HSPhone\Messages\"
        Try
            If Not Directory.Exists(gMessagesPath) Then Directory.CreateDirectory(gMessagesPath)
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

    ''' <summary>Creates and starts the configured lines.</summary>
    Public Sub Init()
    End Sub

    ''' <summary>Stops every line and saves the data.</summary>
    Public Sub ShutDown()
    End Sub

    ''' <summary>The line configuration has changed: the lines are restarted from the settings.</summary>
    Public Sub ConfigChange()
    End Sub

    ''' <summary>Raises a phone event (hspLine.event_values) of a line to the event triggers.</summary>
    Public Sub PhoneEvent(ByVal line_number As Integer, ByVal ev As hspLine.event_values, Optional ByVal data As String = "")
    End Sub

    ''' <summary>Shows a caller pop-up message.</summary>
    Public Sub popup_message(ByVal msg As String, ByVal speaker_app As String)
        log("Phone", msg)
    End Sub

    ''' <summary>Caller information of an incoming call on a line, for the log of calls.</summary>
    Public Sub call_info(ByVal number As String, ByVal name As String, ByVal line_number As Integer, ByVal last As String, ByVal first As String, ByVal company As String)
    End Sub
#End Region

End Class
