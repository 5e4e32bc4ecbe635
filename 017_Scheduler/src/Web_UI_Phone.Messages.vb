' Serves recorded voice-mail audio over HTTP, and fills templates and XML with details of the
' latest call and voice message. GetWavFile and SendAudioFile each work the same way. They cut the
' requested name down to a name relative to gPhoneApp.gMessagesPath, mark the matching message
' read, fall back from .wav to .mp3 and check the result with IsInMessagesFolder. The first then
' returns the whole response as a string, while the second writes it to the connection in
' 32768-byte chunks. GetMBList and changemailbox build the mailbox picker from ghsp's 1-based
' mailbox list. LastCallerData and LastVMData read INI sections and fill in caller details from
' CheckAddressBook's pipe-separated records.
Option Strict Off
Option Explicit On

Imports System.IO
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports System.Web

Partial Module Web_UI_Phone

    ''' <summary>
    ''' Returns a full HTTP/1.0 response, headers and file body, as one string, or "" when the name
    ''' is empty, outside the messages folder or unreadable. Under On Error Resume Next a failing
    ''' step does not stop the method, so Err is cleared before the lookup and before the read to
    ''' let each later check see only its own errors.
    ''' </summary>
    Public Function GetWavFile(ByVal fname As String) As String
        Dim fnum As Short
        Dim outstr As String = ""
        Dim flen As Integer
        Dim wavstring As String = ""
        Dim MyMessAge As Scheduler.clsMessageFile
        Dim Response As New System.Text.StringBuilder
        On Error Resume Next
        If fname = "" Or fname = """" Then Return ""
        If Err.Number Then WriteMon("ERROR", Err.Description, "", 0, "", 0, True)
        ' Both sides are trimmed and lowercased before matching, so a full path in any letter case
        ' is cut to the part after the messages folder. In that branch outstr stays lowercased,
        ' while a bare name keeps its case.
        If InStr(fname.Trim.ToLower, gPhoneApp.gMessagesPath.Trim.ToLower) > 0 Then
            outstr = Replace(fname.Trim.ToLower, gPhoneApp.gMessagesPath.Trim.ToLower, "")
        Else
            outstr = fname
        End If
        MyMessAge = Nothing
        Err.Clear()
        ' The message is looked up by the relative name. Only the first playback of an unread
        ' message sets HasBeenRead and raises EV_ON_ANY_MESSAGES_READ on its line. A missing
        ' message is only logged, and the file is still served.
        MyMessAge = gPhoneApp.FindMessage(outstr)
        If Err.Number = 0 And Not MyMessAge Is Nothing Then
            If Not MyMessAge.HasBeenRead Then
                MyMessAge.HasBeenRead = True
                gPhoneApp.PhoneEvent(MyMessAge.LineNum, hspLine.event_values.EV_ON_ANY_MESSAGES_READ, "")
            End If
        Else
            WriteMon("Error", "No message found for file " & outstr, "", 0, "", 0, True)
        End If

        ' If the .wav is not on disk, the name is lowercased and .wav becomes .mp3. The .mp3
        ' itself is not tested here; a failure to open it shows up in the Err check after the
        ' read.
        If Not System.IO.File.Exists(gPhoneApp.gMessagesPath & outstr) Then outstr = Replace(outstr.ToLower, ".wav", ".mp3")
        ' The folder check runs on the final name, after any .mp3 swap, so a name whose ".."
        ' segments climb out of the messages folder gives an empty result.
        If Not IsInMessagesFolder(gPhoneApp.gMessagesPath & outstr) Then Return ""
        Err.Clear()
        fnum = FreeFile()
        FileOpen(fnum, gPhoneApp.gMessagesPath & outstr, OpenMode.Binary, OpenAccess.Read, OpenShare.Default, -1)
        flen = LOF(fnum)
        ' Space(flen) sizes the string to the file length, and FileGet in binary mode fills it,
        ' one character per byte. Content-Length below uses flen, the byte count.
        wavstring = Space(flen)
        FileGet(fnum, wavstring, -1, False)
        FileClose(fnum)
        ' Any error from the open, length or read steps shows here, because Err was cleared just
        ' before them.
        If Err.Number Then
            WriteMon("ERROR", "Could not read message file " & outstr & ": " & Err.Description, "", 0, "", 0, True)
            Return ""
        End If

        Response.Append("HTTP/1.0 200 OK" & vbCrLf)
        Response.Append("Server: HomeSeer" & vbCrLf)
        ' An Expires date in the past tells the browser not to cache, so a replayed message is
        ' fetched again.
        Response.Append("Expires: Tue, 7 Sep 1993 16:18:35 GMT" & vbCrLf)
        ' The type follows the final extension: a name ending in ".mp3" after the swap gives
        ' audio/mp3, and every other name gives audio/x-wav.
        If outstr.ToLower.EndsWith(".mp3") Then
            Response.Append("Content-Type: audio/mp3" & vbCrLf)
        Else
            Response.Append("Content-Type: audio/x-wav" & vbCrLf)
        End If
        Response.Append("Accept-Ranges: bytes" & vbCrLf)
        Response.Append("Content-Length: " & flen.ToString & vbCrLf & vbCrLf)
        Response.Append(wavstring)
        Return Response.ToString
    End Function
    ''' <summary>
    ''' Writes the audio file straight to the connection in state instead of returning it. Failures
    ''' after the lookup jump to BADFILE, which sends a 404 page. A file missing under both
    ''' extensions is only logged, and nothing is sent.
    ''' </summary>
    Private Sub SendAudioFile(ByRef state As StateObject, ByRef fname As String)
        Dim outstr As String = ""
        Dim tlen As Integer
        Dim Response As New System.Text.StringBuilder
        Dim encoding As String
        Dim Err_Number As Int32


        If fname Is Nothing Then fname = ""
        If fname.Trim = "" Then Exit Sub
        Try


            If InStr(fname.Trim.ToLower, gPhoneApp.gMessagesPath.Trim.ToLower) > 0 Then
                outstr = Replace(fname.Trim.ToLower, gPhoneApp.gMessagesPath.Trim.ToLower, "")
            Else
                outstr = fname
            End If

            ' now find the message
            Dim MyMessAge As Scheduler.clsMessageFile
            MyMessAge = Nothing
            MyMessAge = gPhoneApp.FindMessage(outstr)
            If Not MyMessAge Is Nothing Then
                If Not MyMessAge.HasBeenRead Then
                    MyMessAge.HasBeenRead = True
                    gPhoneApp.PhoneEvent(MyMessAge.LineNum, hspLine.event_values.EV_ON_ANY_MESSAGES_READ, "")
                End If
            Else
                WriteMon("Error", "No message found for file " & outstr, "", 0, "", 0, True)
            End If

            ' Unlike GetWavFile, both names are tested here, so a missing .mp3 ends the method
            ' before any read.
            If Not System.IO.File.Exists(gPhoneApp.gMessagesPath & outstr) Then
                outstr = Replace(outstr.ToLower, ".wav", ".mp3")
                If Not System.IO.File.Exists(gPhoneApp.gMessagesPath & outstr) Then
                    WriteMon("Error", "Could not find file " & fname & " to play phone audio file.", "", 0, "", 0, True)
                    Exit Sub
                End If
            End If
            outstr = gPhoneApp.gMessagesPath & outstr
            ' encoding comes from the original fname through MidString and is used only in the
            ' application/ fallback Content-Type below.
            encoding = MidString(fname, 2, ".")
            ' Decoding happens after the existence tests above, which ran on the encoded name. It
            ' happens before the folder and file checks below, so those two judge the path that is
            ' actually read.
            outstr = HttpUtility.UrlDecode(outstr, System.Text.Encoding.UTF8)

            If Not IsInMessagesFolder(outstr) Then
                GoTo BADFILE
            End If

            If Not My.Computer.FileSystem.FileExists(outstr) Then
                GoTo BADFILE
            End If
        Catch ex As Exception
            WriteMon("ERROR", "In SendAudioFile: " & ex.Message, "", 0, "", 0, True)
            GoTo BADFILE
        End Try


        Dim fBytetoSend() As Byte
        Try

            fBytetoSend = My.Computer.FileSystem.ReadAllBytes(outstr)

        Catch ex As Exception
            ' The error number of the failed read is kept and passed to TextFileToString while the
            ' error page is built.
            Err_Number = Err.Number
            GoTo BADFILE
        End Try
        ' The BADFILE label sits inside this If, so an empty file and every GoTo above reach the
        ' same 404 response and the Exit Sub after it.
        If fBytetoSend.Length < 1 Then

BADFILE:
            Try
                Response.Append("HTTP/1.0 404 OK" & vbCrLf)
                Response.Append("Server: HomeSeer" & vbCrLf & vbCrLf)
                Response.Append("<HTML><h2>Bad Request: " & HttpUtility.HtmlEncode(fname) & "</h2></HTML>" & vbCrLf)
                Response.Append(TextFileToString(sOEM & "tail.htm", False, Err_Number, False))
                ' The error page goes out through tcp_start_send with True, and any failure while
                ' sending it is ignored.
                gWebServer.tcp_start_send(state, Response.ToString, True)

            Catch ex As Exception


            End Try
            Exit Sub
        End If

        Response.Append("HTTP/1.0 200 OK" & vbCrLf)
        Response.Append("Server: HomeSeer" & vbCrLf)
        ' Only names under /images/homeseer or /images/cached get a far-future Expires header, so
        ' message audio normally gets none.
        With fname.ToLower
            If .Contains("/images/homeseer") Or .Contains("/images/cached") Then Response.Append("Expires: Sun, 10 Jan 2040 19:20:00 GMT" & vbCrLf)
        End With
        ' The type is picked by substring of the uppercased name, and the first match wins, so
        ' "HTM" anywhere in the name means HTML before WAV is tested. Example: "msg1.wav" fails
        ' HTM and WML, then matches WAV and gives audio/x-wav; "msg1.mp3" falls through to MP3.
        With fname.ToUpper
            If .Contains("HTM") Or .Contains("HTML") Then
                Response.Append("Content-Type: text/html; charset=" & Web_Server.WebEncoding.WebName & vbCrLf)
            ElseIf .Contains("WML") Then
                Response.Append("Content-Type: text/vnd.wap.wml" & vbCrLf)
            ElseIf .Contains("WAV") Then
                Response.Append("Content-Type: audio/x-wav" & vbCrLf)
            ElseIf .Contains("CSS") Then
                Response.Append("Content-Type: text/css" & vbCrLf)
            ElseIf .Contains("MP3") Then
                Response.Append("Content-Type: audio/mp3" & vbCrLf)
            Else
                Response.Append("Content-Type: application/" & encoding & vbCrLf)
            End If
        End With
        tlen = fBytetoSend.Length
        Response.Append("Accept-Ranges: bytes" & vbCrLf)
        Response.Append("Content-Length: " & tlen.ToString & vbCrLf & vbCrLf)
        ' disconnect is raised once for the header send and once for each chunk except the last.
        ' The number of increments is therefore one less than the number of Send calls: a file of
        ' up to 32768 bytes makes two sends and one increment.
        state.disconnect += 1
        Web_Server.Send(state, Response.ToString)

        'see if we need to send this in chunks
        If tlen <= 32768 Then
            Web_Server.Send(state, fBytetoSend, tlen)
        Else
            'send chunks
            Dim sent As Integer
            Dim c As Integer
            Dim b() As Byte

            ' Example for 70000 bytes: offsets 0 and 32768 send full 32768-byte chunks and each
            ' adds to disconnect. At 65536, 65536 + 32768 is not below 70000, so c = 4464 and this
            ' final chunk adds nothing. A 65536-byte file sends two full chunks, and the second
            ' counts as the last.
            For sent = 0 To tlen - 1 Step 32768
                If sent + 32768 < tlen Then
                    state.disconnect += 1
                    c = 32768
                Else
                    c = tlen - sent
                End If
                ' b is resized for each chunk, so the final short chunk holds exactly c bytes.
                ReDim b(c - 1)

                Array.Copy(fBytetoSend, sent, b, 0, c)
                Web_Server.Send(state, b, c)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Returns every mailbox ghsp reports, numbered from 1, keyed by username or, with NumericKey,
    ''' by "N" plus the mailbox number. SortedList orders keys as strings, so numeric keys sort N1,
    ''' N10, N2. If two mailboxes share a key, Add raises an error that On Error Resume Next passes
    ''' over, and only the first is kept.
    ''' </summary>
    Private Function GetMBList(Optional ByVal NumericKey As Boolean = False) As SortedList
        Dim nummb As Short
        Dim username As String = ""
        Dim mailbox As String = ""
        Dim MB As Scheduler.clsMailbox
        Dim mbox As Short
        Dim MBList As New SortedList

        On Error Resume Next
        nummb = ghsp.MBCount()
        username = gCurrentUserObj.username
        mailbox = GetSettingWithFile("", "Settings", username & "selectmbox", "", PluginINI)
        If mailbox = "" Then
            MB = ghsp.MBGetDefault
            ' set the name in the users selected
            mailbox = MB.username
        End If
        For mbox = 1 To nummb
            MB = Nothing
            MB = ghsp.MBGet(mbox)
            If Not MB Is Nothing Then
                If NumericKey Then
                    MBList.Add("N" & MB.Number.ToString, MB)
                Else
                    MBList.Add(MB.username, MB)
                End If
            End If
        Next mbox
        Return MBList
    End Function
    ''' <summary>
    ''' Pads a one-character number with a leading zero: 7 gives "07" and 12 stays "12". A negative
    ''' digit such as -5 is already two characters and comes back as "-5".
    ''' </summary>
    Private Function DoubleDigit(ByRef dig As Short) As String
        Dim outstr As String

        If Len(dig.ToString) = 0 Then
            outstr = "00"
        ElseIf Len(dig.ToString) = 1 Then
            outstr = "0" & dig.ToString
        Else
            outstr = dig.ToString
        End If
        Return outstr
    End Function
    ''' <summary>
    ''' Builds a form with one radio button per mailbox, in username order, for choosing the mailbox
    ''' saved under the "&lt;user&gt;selectmbox" Settings key. It also sets the shared strUserName
    ''' to the current user, and the menu builders read that value.
    ''' </summary>
    Private Function changemailbox() As String
        Dim htmlstr As clsString
        Dim NumMb As Short
        Dim idx As Short
        Dim checked As Short
        Dim username As String = ""
        Dim MB As Scheduler.clsMailbox

        On Error Resume Next
        htmlstr = New clsString

        ' get the select Mailbox
        NumMb = ghsp.MBCount
        strUserName = gCurrentUserObj.username
        username = GetSettingWithFile("", "Settings", strUserName & "selectmbox", "", PluginINI)
        ' If no choice is saved, the default mailbox's name is used as the current choice.
        If username = "" Then username = ghsp.MBGetDefault.username

        Dim MBList As SortedList = GetMBList(False)

        htmlstr.Add(vbCrLf)
        htmlstr.Add("<form method=""post"" action=""/hspw")
        ' headstyle=1 is carried into the post URL only when the current page uses it.
        If intHeadStyle = 1 Then
            htmlstr.Add("?headstyle=1")
        End If
        htmlstr.Add("""" & ">")
        htmlstr.Add("<table>")
        htmlstr.Add(HTML_StartRow("", "", Nothing, "", Nothing))
        htmlstr.Add("<td class=""tableheader"" colspan=""3"">Select the Mailbox</td>")
        htmlstr.Add("</tr>" & vbCrLf)
        htmlstr.Add(vbCrLf)
        htmlstr.Add("<tr class=""tablecolumn"">")
        htmlstr.Add("<td>Select</td>")
        htmlstr.Add("<td>Messages</td>")
        htmlstr.Add("<td>Mailbox</td>")
        htmlstr.Add("</tr>" & vbCrLf)
        htmlstr.Add(vbCrLf)

        checked = 0
        idx = 0

        For idx = 0 To MBList.Count - 1
            MB = MBList.GetByIndex(idx)
            ' Row classes alternate, starting with tableroweven at index 0.
            If idx Mod 2 = 0 Then
                htmlstr.Add("<tr class=""tableroweven"">")
            Else
                htmlstr.Add("<tr class=""tablerowodd"">")
            End If

            htmlstr.Add("<td>")
            htmlstr.Add("<input type=""radio"" value=""")
            htmlstr.Add(MB.username)
            ' Every radio uses the field name vboxnmuber, so the form posts only the chosen
            ' username.
            htmlstr.Add(""" name=""vboxnmuber"" ")
            If username = MB.username Then
                htmlstr.Add("checked ")
                checked = 1
            End If
            ' The list is keyed by username, so at most one row matches. If none has matched by
            ' the last row, that row is checked, so a non-empty list always posts a choice.
            ' Example: with three mailboxes and a stale saved name, the third is checked.
            If checked = 0 And idx = MBList.Count - 1 Then htmlstr.Add("checked ")
            htmlstr.Add(" class=""formradio"">")
            htmlstr.Add("</td>")
            htmlstr.Add("<td>")
            htmlstr.Add(MB.total_messages.ToString)
            htmlstr.Add("</td>")
            htmlstr.Add("<td>")
            htmlstr.Add(MB.username)
            htmlstr.Add("</td>")
            htmlstr.Add("</tr>" & vbCrLf)
            htmlstr.Add(vbCrLf)
        Next
        htmlstr.Add(HTML_StartRow("", "", Nothing, "", Nothing))
        htmlstr.Add("<td align=""center"" colspan=""3"">")
        htmlstr.Add("<input type=""submit"" class=""formbutton"" name=""selectedmailbox"" value=""Change"">")
        htmlstr.Add("</td>")
        htmlstr.Add("</tr>" & vbCrLf)
        htmlstr.Add("</table>")
        htmlstr.Add(AddHidden("ref_page", "hspw"))
        htmlstr.Add("</form>" & vbCrLf)
        Return htmlstr.value
    End Function
    Public Function LastCallerData(ByRef line As Short) As String
        Dim StrData() As String
        Dim Name As String = ""
        Dim PBName As String = ""
        Dim AnnText As String = ""
        Dim number As String = ""
        Dim ctime As String = ""
        Dim ImageName As String = ""
        Dim strCID As String

        On Error Resume Next

        If line < 2 Then
            Name = GetSettingWithFile("", "LastCaller", "CIDName", "", PluginINI)
            strCID = GetSettingWithFile("", "LastCaller", "CIDNumber", "", PluginINI)
        Else
            Name = GetSettingWithFile("", "LastCaller-" & line.ToString, "CIDName", "", PluginINI)
            strCID = GetSettingWithFile("", "LastCaller-" & line.ToString, "CIDNumber", "", PluginINI)
        End If
        ' The number is cleaned only for the address-book lookup; without a match, the raw strCID
        ' is what is shown.
        Dim CIDNumber As String = CleanNumber(strCID, False)
        PBName = CheckAddressBook(CIDNumber)
        If PBName = "" Then
            number = strCID
            AnnText = ""
            ImageName = ""
        Else
            ' A match is a pipe-separated record: fields 0 and 1 form the name, 3 the number, 4
            ' the display image and 5 the announce text. Under On Error Resume Next, a record with
            ' fewer fields leaves the affected values as they were.
            StrData = Split(PBName, "|")
            Name = StrData(0) & " " & StrData(1)
            number = StrData(3)
            AnnText = StrData(5)
            ImageName = StrData(4)
        End If
        Dim sMsg As String = GetSettingWithFile("", "LastCaller", "message", "", PluginINI)
        Dim result As String

        ctime = GetSettingWithFile("", "LastCaller", "CallTime", "", PluginINI)
        ' Only the name, number and time are URL-decoded; the image and announce text go in as
        ' stored.
        Name = System.Web.HttpUtility.UrlDecode(Name, System.Text.Encoding.UTF8)
        number = System.Web.HttpUtility.UrlDecode(number, System.Text.Encoding.UTF8)
        ctime = System.Web.HttpUtility.UrlDecode(ctime, System.Text.Encoding.UTF8)


        ' Replace uses CompareMethod.Text, so "#calleridname#" matches as well as
        ' "#CallerIDName#", and every occurrence is replaced.
        result = Replace(sMsg, "#CallerIDName#", Name, 1, -1, CompareMethod.Text)
        result = Replace(result, "#CallerIDNumber#", number, 1, -1, CompareMethod.Text)
        result = Replace(result, "#CallerIDTimeDate#", ctime, 1, -1, CompareMethod.Text)
        result = Replace(result, "#CallerDisplayImage#", ImageName, 1, -1, CompareMethod.Text)
        result = Replace(result, "#CallerAnnounceText#", AnnText, 1, -1, CompareMethod.Text)
        Return result

    End Function
    ''' <summary>
    ''' Finds the newest voice message across all mailboxes. It returns the LastVoiceMail template
    ''' filled with that message or, when MessageInfo is True, an XML document with the same values
    ''' plus the last caller's details.
    ''' </summary>
    Public Function LastVMData(Optional ByRef MessageInfo As Boolean = False) As String
        Dim outstr As String = ""
        Dim n As Short
        Dim MyMailB As Scheduler.clsMailbox
        Dim MyMessage As Scheduler.clsMessageFile
        Dim FName As String
        Dim Lennum As Short
        Dim seconds, minutes, hours As Short
        Dim msgCount, x As Short
        Dim MailBoxList As New SortedList
        Dim MyCalllog As Scheduler.Classes.clsCallLog
        Dim LogFlag As Short = 0
        Dim idx As Short
        Dim PBInfo As String = ""
        Dim buildstring As New System.Text.StringBuilder
        Dim strVB() As String

        msgCount = ghsp.MBCount

        ' msgCount here holds the mailbox count, and x holds each mailbox's message count. Both
        ' loops start at 1.
        For idx = 1 To msgCount
            MyMailB = ghsp.MBGet(idx)
            x = MyMailB.total_messages
            If x > 0 Then
                For n = 1 To x
                    MyCalllog = New Scheduler.Classes.clsCallLog()
                    MyMessage = MyMailB.messages(n)
                    FName = MyMessage.FileName
                    MyCalllog.FileName = FName
                    LogFlag = 1
                    MyCalllog.MailBox = MyMailB.username
                    MyCalllog.CallDateTime = MyMessage.mdate
                    MyCalllog.LineNum = MyMessage.LineNum
                    ' The address-book record has the same layout as in LastCallerData, with field
                    ' 2 as the number type.
                    PBInfo = CheckAddressBook(MyMessage.CIDNumber)
                    If PBInfo = "" Then
                        MyCalllog.CallFrom = MyMessage.CIDName
                        MyCalllog.CallNumber = formatPhone(MyMessage.CIDNumber)
                        MyCalllog.NumType = "Number"
                        MyCalllog.InPBook = False
                        MyCalllog.Display = ""
                    Else
                        strVB = Split(PBInfo, "|")
                        MyCalllog.CallFrom = strVB(0) & " " & strVB(1)
                        MyCalllog.CallNumber = strVB(3)
                        MyCalllog.NumType = strVB(2)
                        MyCalllog.InPBook = True
                        MyCalllog.Display = strVB(4)
                    End If
                    ' The message length is read from the file under gExePath\messages, not under
                    ' gMessagesPath.
                    Lennum = GetMessageLen(gExePath & "\messages\" & FName)
                    buildstring = New System.Text.StringBuilder

                    ' Lennum is split into hours, minutes and seconds: 5 gives "0:05", 75 gives
                    ' "01:15" and 3725 gives "1:02:05". Hours appear only when above zero, and
                    ' minutes are padded only when nonzero.
                    hours = Int(Lennum / 3600)
                    minutes = Int((Lennum - hours * 3600) / 60)
                    seconds = Lennum - hours * 3600 - minutes * 60
                    If hours > 0 Then
                        buildstring.Append(hours)
                        buildstring.Append(":")
                    End If
                    If minutes > 0 Then
                        If minutes < 10 Then buildstring.Append("0")
                        buildstring.Append(minutes)
                    Else
                        buildstring.Append("0")
                    End If
                    buildstring.Append(":")
                    If seconds < 10 Then buildstring.Append("0")
                    buildstring.Append(seconds)
                    MyCalllog.Length = buildstring.ToString
                    buildstring = New System.Text.StringBuilder
                    If MyMessage.HasBeenRead Then
                        MyCalllog.Status = "R"
                    Else
                        MyCalllog.Status = "U"
                    End If
                    ' The key is the message time to hundredths of a second, so string order is
                    ' time order and the last index holds the newest message. Two messages with
                    ' the same key make Add raise, and with no error handler here the exception
                    ' leaves the method.
                    MailBoxList.Add(Format(MyMessage.mdate, "yyyyMMddHHmmssff"), MyCalllog)
                Next
            End If
        Next
        MyCalllog = Nothing
        ' When no mailbox holds a message, a record of "N/A" values stamped with the current time
        ' is reported instead.
        If LogFlag = 0 Then
            MyCalllog = New Scheduler.Classes.clsCallLog
            MyCalllog.CallDateTime = Now
            MyCalllog.CallFrom = "N/A"
            MyCalllog.CallNumber = "N/A"
            MyCalllog.Status = "N/A"
            MyCalllog.FileName = "N/A"
            MyCalllog.Length = "N/A"
            MyCalllog.NumType = "N/A"
            MyCalllog.InPBook = False
            MyCalllog.Display = ""
            MyCalllog.MailBox = "N/A"
        Else
            MyCalllog = MailBoxList.GetByIndex(MailBoxList.Count - 1)
        End If

        buildstring = New System.Text.StringBuilder
        If MessageInfo = False Then
            If Not MyCalllog Is Nothing Then
                ' The template is stored URL-encoded. It is decoded first, and then its
                ' placeholders are replaced, matched case-insensitively.
                outstr = System.Web.HttpUtility.UrlDecode(GetSettingWithFile("", "LastVoiceMail", "message", "", PluginINI), System.Text.Encoding.UTF8)

                outstr = Replace(outstr, "#CallDate#", Format(MyCalllog.CallDateTime, "ddd, MMM d, yyyy"), 1, -1, CompareMethod.Text)
                outstr = Replace(outstr, "#CallTime#", FormatDateTime(MyCalllog.CallDateTime, DateFormat.LongTime), 1, -1, CompareMethod.Text)
                outstr = Replace(outstr, "#CallDateTime#", FormatDateTime(MyCalllog.CallDateTime, DateFormat.GeneralDate), 1, -1, CompareMethod.Text)
                outstr = Replace(outstr, "#CallFrom#", MyCalllog.CallFrom, 1, -1, CompareMethod.Text)
                outstr = Replace(outstr, "#CallNumber#", MyCalllog.CallNumber, 1, -1, CompareMethod.Text)
                outstr = Replace(outstr, "#Status#", MyCalllog.Status, 1, -1, CompareMethod.Text)
                outstr = Replace(outstr, "#FileName#", MyCalllog.FileName, 1, -1, CompareMethod.Text)
                outstr = Replace(outstr, "#Length#", MyCalllog.Length, 1, -1, CompareMethod.Text)
                outstr = Replace(outstr, "#NumType#", MyCalllog.NumType, 1, -1, CompareMethod.Text)
                If MyCalllog.InPBook = True Then
                    outstr = Replace(outstr, "#InPBook#", "Yes", 1, -1, CompareMethod.Text)
                Else
                    outstr = Replace(outstr, "#InPBook#", "No", 1, -1, CompareMethod.Text)
                End If

                outstr = Replace(outstr, "#Display#", MyCalllog.Display, 1, -1, CompareMethod.Text)
                outstr = Replace(outstr, "#Mailbox#", MyCalllog.MailBox, 1, -1, CompareMethod.Text)
            Else
                outstr = "Error in LastVMData"
            End If
        Else

            ' Each value is passed through xmlcleanup, which escapes characters such as & and <
            ' before they go into the element text.
            buildstring.Append("<?xml version=""1.0""?>")
            buildstring.Append(vbCrLf)
            buildstring.Append("<HSPhone>")
            buildstring.Append(vbCrLf)

            buildstring.Append("<item variable=""$CallDate"" description=""Date of last voice mail message left"">")
            buildstring.Append(xmlcleanup(Format(MyCalllog.CallDateTime, "ddd, MMM d, yyyy")))
            buildstring.Append("</item>")
            buildstring.Append(vbCrLf)
            buildstring.Append("<item variable=""$CallTime"" description=""Time of last voice mail message left"">")
            buildstring.Append(xmlcleanup(FormatDateTime(MyCalllog.CallDateTime, DateFormat.LongTime)))
            buildstring.Append("</item>")
            buildstring.Append(vbCrLf)
            buildstring.Append("<item variable=""$CallDateTime"" description=""Date - Time of last voice mail message left"">")
            buildstring.Append(xmlcleanup(FormatDateTime(MyCalllog.CallDateTime, DateFormat.GeneralDate)))
            buildstring.Append("</item>")
            buildstring.Append(vbCrLf)
            buildstring.Append("<item variable=""$CallFrom"" description=""The name of the caller the message is from"">")
            buildstring.Append(xmlcleanup(MyCalllog.CallFrom))
            buildstring.Append("</item>")
            buildstring.Append(vbCrLf)
            buildstring.Append("<item variable=""$CallNumber"" description=""The phone number the message is from"">")
            buildstring.Append(xmlcleanup(MyCalllog.CallNumber))
            buildstring.Append("</item>")
            buildstring.Append(vbCrLf)
            buildstring.Append("<item variable=""$ReadStatus"" description=""R or U for read or unread."">")
            buildstring.Append(xmlcleanup(MyCalllog.Status))
            buildstring.Append("</item>")
            buildstring.Append(vbCrLf)
            buildstring.Append("<item variable=""$MessageFileName"" description=""The file name of the message"">")
            buildstring.Append(xmlcleanup(MyCalllog.FileName))
            buildstring.Append("</item>")
            buildstring.Append(vbCrLf)
            buildstring.Append("<item variable=""$MessageLength"" description=""the time length of the last message"">")
            buildstring.Append(xmlcleanup(MyCalllog.Length))
            buildstring.Append("</item>")
            buildstring.Append(vbCrLf)
            buildstring.Append("<item variable=""$NumType"" description=""if caller is in the address book, this will be either work, home or cell phone depending on what was matched."">")
            buildstring.Append(xmlcleanup(MyCalllog.NumType))
            buildstring.Append("</item>")
            buildstring.Append(vbCrLf)
            buildstring.Append("<item variable=""$InPhoneBook"" description=""Is the caller in the address book - Yes or No"">")
            If MyCalllog.InPBook = True Then
                buildstring.Append("Yes")
            Else
                buildstring.Append("No")
            End If
            buildstring.Append("</item>")
            buildstring.Append(vbCrLf)
            buildstring.Append("<item variable=""$DisplayImage"" description=""If an image has been entered to display for this caller, this is the path and image name."">")
            buildstring.Append(xmlcleanup(MyCalllog.Display))
            buildstring.Append("</item>")
            buildstring.Append(vbCrLf)
            buildstring.Append("<item variable=""$MailboxName"" description=""The name of the mailbox the message was left in."">")
            buildstring.Append(xmlcleanup(MyCalllog.MailBox))
            buildstring.Append("</item>")
            buildstring.Append(vbCrLf)

            Dim strNumber As String = ""
            Dim PBName As String = ""
            Dim strVal() As String

            ' The caller items come from the LastCaller section, not from the voice message, so
            ' they can describe a different call.
            strNumber = GetSettingWithFile("", "LastCaller", "CIDNumber", "", PluginINI)
            Dim CIDNumber As String = CleanNumber(strNumber, False)

            PBName = CheckAddressBook(CIDNumber)
            If PBName = "" Then
                buildstring.Append("<item variable=""$CallerIDName"" description=""The name of the last caller."">")
                buildstring.Append(xmlcleanup(GetSettingWithFile("", "LastCaller", "CIDName", "", PluginINI)))
                buildstring.Append("</item>")
                buildstring.Append(vbCrLf)

                buildstring.Append("<item variable=""$CallerIDNumber"" description=""The number of the last caller."">")
                buildstring.Append(xmlcleanup(GetSettingWithFile("", "LastCaller", "CIDNumber", "", PluginINI)))
                buildstring.Append("</item>")
                buildstring.Append(vbCrLf)

                buildstring.Append("<item variable=""$CallerAnnounceText"" description=""The text used to announce the caller"">")
                ' Without an address-book match, the announce text and image are each written as a
                ' single space.
                buildstring.Append(" ")
                buildstring.Append("</item>")
                buildstring.Append(vbCrLf)

                buildstring.Append("<item variable=""$CallerDisplayImage"" description=""The Display Image from the Address Book for the Last Caller"">")
                buildstring.Append(" ")
                buildstring.Append("</item>")
                buildstring.Append(vbCrLf)
            Else
                buildstring.Append("<item variable=""$CallerIDName"" description=""The name of the of the last caller."">")
                strVal = Split(PBName, "|")
                buildstring.Append(xmlcleanup(strVal(0) & " " & strVal(1)))
                buildstring.Append("</item>")
                buildstring.Append(vbCrLf)

                buildstring.Append("<item variable=""$CallerIDNumber"" description=""The number of the last caller."">")
                buildstring.Append(xmlcleanup(strVal(3)))
                buildstring.Append("</item>")
                buildstring.Append(vbCrLf)

                buildstring.Append("<item variable=""$CallerAnnounceText"" description=""The text used to announce the caller"">")
                buildstring.Append(xmlcleanup(strVal(5)))
                buildstring.Append("</item>")
                buildstring.Append(vbCrLf)

                buildstring.Append("<item variable=""$CallerDisplayImage"" description=""The Display Image from the Address Book for the Last Caller"">")
                buildstring.Append(xmlcleanup(strVal(4)))
                buildstring.Append("</item>")
                buildstring.Append(vbCrLf)
            End If

            buildstring.Append("<item variable=""$CallerIDTimeDate"" description=""Time - Date of last call."">")
            buildstring.Append(xmlcleanup(GetSettingWithFile("", "LastCaller", "CallTime", "", PluginINI)))
            buildstring.Append("</item>")
            buildstring.Append(vbCrLf)

            buildstring.Append("</HSPhone>")
            outstr = buildstring.ToString

        End If
        Return outstr
    End Function
    ''' <summary>
    ''' HtmlEncode escapes &amp;, &lt;, &gt; and quotes, which covers the characters that are
    ''' special in XML element text.
    ''' </summary>
    Private Function xmlcleanup(ByRef strValue As String) As String
        Return HttpUtility.HtmlEncode(strValue)
    End Function
    ''' <summary>
    ''' Returns True only when fullName, resolved to an absolute path, starts with the resolved
    ''' messages folder, ignoring case. GetFullPath collapses ".." segments, so
    ''' "&lt;messages&gt;\..\x.ini" resolves outside and fails. An unset folder means the current
    ''' directory plus a trailing separator. Any exception, such as one from an invalid path, gives
    ''' False.
    ''' </summary>
    Private Function IsInMessagesFolder(ByVal fullName As String) As Boolean
        Try
            Dim basePath As String = gPhoneApp.gMessagesPath
            Dim baseFull As String
            If basePath Is Nothing OrElse basePath.Trim = "" Then
                baseFull = Path.GetFullPath(".")
                If Not baseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then baseFull &= Path.DirectorySeparatorChar.ToString()
            Else
                baseFull = Path.GetFullPath(basePath)
            End If
            Dim target As String = Path.GetFullPath(fullName)
            Return target.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
