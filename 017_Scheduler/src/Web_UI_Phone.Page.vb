' Builds the phone section of the web interface from one request's query pairs. It first checks
' that the phone app exists, then reads the pairs into local variables and saves some per-user INI
' settings. Next it runs at most one `doaction` command, such as dialing, marking mailbox
' messages, or controlling the playback device. Finally it renders the page chosen by `page`
' inside a menu frame. Module-level state shared by this flow (`strUserName`, `intHeadStyle`,
' `intUsePPC`) is reset at the start of each call. `IsInMessagesPath` decides whether a voicemail
' file may be streamed directly to the client.
Imports System.IO
Imports Scheduler.Web_Server
Imports System.Data.SQLite
Imports Scheduler.Classes
Imports HomeSeerAPI

Partial Module Web_UI_Phone

    ''' <summary>
    ''' Returns the full response text for one request. The `doaction` value (`h`) runs a side
    ''' effect, and the `page` value (`g`) picks the content. When an action runs and the page is
    ''' not an add-to-phonebook variant, the result is the minimal page instead of a full menu page.
    ''' The `vmailplay` action returns an empty string after writing the audio itself.
    ''' </summary>
    Function BuildPhoneWebPage(ByRef confPage As confPageBuilder, ByRef state As StateObject) As String

        Dim q As String
        Dim f As String
        ' Single-letter variables carry query values: `p` is the number, `i` the name, `h` the
        ' action, `g` the page, `j` the modify fields, `k` the edit id, and `n` holds the built
        ' body while headers are prepended.
        Dim g, h, p, i, j, k, l, m, n As String
        Dim w As String
        Dim links As String
        Dim pt As Short
        Dim t As String
        Dim PhoneBookId As Integer
        Dim iAnswer, bypageload As Short
        Dim p0, p1, p2, p3 As String
        Dim iOrderDir, iCIDView As Short
        Dim msg As String
        Dim m0, m1, m2, m3, vs, ls, lfile As String
        Dim iMBoxCount As Short
        Dim cl As clsMailbox
        Dim vp, vo As String



        ' Without the phone app there is nothing to render, so a static "Disabled" notice is
        ' returned before any query processing or settings writes.
        If gPhoneApp Is Nothing Then
            Dim sb As New System.Text.StringBuilder
            sb.Append("<html><head></head><body>")
            sb.Append("<p><table width=""100%"" border=""2"" cellspacing=""0"" cellpadding=""30"">")
            sb.Append("<tr><td bgcolor=""#FF0000"" align=""center"">")
            sb.Append("<b><font size=""7"">Disabled</font></b>")
            sb.Append("</td></tr></table></p>")
            sb.Append("<center>")
            sb.Append("The Phone Interface is Not Enabled.")
            sb.Append("</body></html>")
            Return sb.ToString()
        End If

        f = ""
        q = ""
        g = ""
        h = ""
        p = ""
        i = ""
        j = ""
        k = ""
        l = ""
        m = ""
        n = ""
        w = ""
        links = ""
        t = ""
        p0 = ""
        p1 = ""
        p2 = ""
        p3 = ""
        vp = ""
        vo = ""
        msg = ""
        lfile = ""


        ' From here on, a failing statement is skipped and execution continues. For example, a
        ' non-numeric `wt` or `curpos` leaves the previous value (1 or 0) in place instead of
        ' aborting the page.
        On Error Resume Next

        ' `strUserName` prefixes every per-user INI key written below, so it must be set before
        ' the pair loop runs.
        strUserName = gCurrentUserObj.username
        q = ""
        pt = 0
        intHeadStyle = 0
        intUsePPC = 0
        bypageload = 0
        iMBoxCount = 1
        ' Default Caller ID sort column and direction, used unless `calleridsort` or `orderdir`
        ' appear in the query.
        p1 = "CallDateTime"
        p2 = "d"

        ' Pairs are handled in query order, so a later pair overrides an earlier one that sets the
        ' same variable. For example, `message_file` after `playfile` replaces `lfile`.
        For x As Short = 0 To state.lPairs - 1
            f = LCase(state.tPair(x).Name)

            Select Case f

                Case "number"
                    p = state.tPair(x).Value
                Case "name"
                    i = state.tPair(x).Value
                Case "wt"
                    iMBoxCount = CShort(state.tPair(x).Value)
                Case "tb"
                    SaveSettingWithFile("Settings", strUserName & "lastletter", state.tPair(x).Value, PluginINI)
                Case "headstyle"
                    intHeadStyle = 1
                Case "doaction"
                    h = LCase(state.tPair(x).Value)
                Case "page"
                    g = LCase(state.tPair(x).Value)

                    ' Rewrites the pair stored in `state` to `phonebook`, while `g` keeps
                    ' `addphonebook` for this call. Anything that reads `state` afterwards
                    ' therefore sees the phonebook page.
                    If g.Trim.ToLower = "addphonebook" Or g.Trim.ToLower = "addphonebook2" Then
                        state.tPair(x).Value = "phonebook"
                    End If

                Case "orderdir"
                    p2 = state.tPair(x).Value
                Case "modifyfields"
                    j = state.tPair(x).Value
                Case "ed"
                    k = state.tPair(x).Value
                Case "playfile"
                    ' `playfile` is relative to the messages folder, while `message_file` is taken
                    ' as given.
                    lfile = gPhoneApp.gMessagesPath & state.tPair(x).Value
                Case "message_file"
                    lfile = state.tPair(x).Value
                Case "curpos"
                    iAnswer = CShort(LCase(state.tPair(x).Value))
                Case "selectview"
                    SaveSettingWithFile("Settings", strUserName & "SelectView", state.tPair(x).Value, PluginINI)
                Case "lettertab"
                    SaveSettingWithFile("Settings", strUserName & "lastletter", state.tPair(x).Value, PluginINI)
                Case "addnew"
                    g = "addtophonebook"
                Case "gotocalleridoptions"
                    g = "calleridoptions"
                Case "calleridsort"
                    p1 = state.tPair(x).Value
                Case "calleridview"
                    SaveSettingWithFile("Settings", strUserName & "calleridview", state.tPair(x).Value, PluginINI)
                ' Advances the saved mailbox selection to the next mailbox, wrapping around. With
                ' 3 mailboxes and #3 saved, `iOrderDir` becomes 1, so mailbox #1 is saved. If the
                ' saved name matches none, the default mailbox is saved. Here `iOrderDir` is used
                ' only as a mailbox index.
                Case "mb"
                    vs = GetSettingWithFile("", "Settings", strUserName & "selectmbox", "", PluginINI)
                    iMBoxCount = ghsp.MBCount()
                    ls = ""
                    For rec As Short = 1 To iMBoxCount
                        cl = ghsp.MBGet(rec)
                        If cl.username = vs Then
                            If rec = iMBoxCount Then
                                iOrderDir = 1
                            Else
                                iOrderDir = rec + 1

                            End If
                            cl = ghsp.MBGet(iOrderDir)
                            ls = cl.username
                            Exit For
                        End If
                    Next

                    If ls = "" Then
                        cl = ghsp.MBGetDefault()
                        ls = cl.username
                    End If

                    SaveSettingWithFile("Settings", strUserName & "selectmbox", ls, PluginINI)

                    cl = Nothing
            End Select
        Next

        '' Build Page
        Dim sbPhone As New clsString

        If h <> "" Then

            Select Case h
                Case "addpb"
                    ' Adds the entry immediately. `PhoneBookId` is not used further on this path
                    ' because the response is just the minimal page.
                    PhoneBookId = addphonebook(i, p, False)
                Case "dialnum"

                    ' `p1` and `p2` are reused here for dialing prefixes, which replaces the
                    ' Caller ID sort values read from the query.
                    p0 = GetSettingWithFile("", "HSPhone", "gLocalAC", "", PluginINI)
                    p1 = GetSettingWithFile("", "HSPhone", "gPrefixLD", "", PluginINI)
                    p2 = GetSettingWithFile("", "HSPhone", "gPrefixAll", "", PluginINI)


                    ' Normalises the number before prefix rules are applied. Example: local code
                    ' 555, long-distance prefix 1, all-calls prefix 9. The number 5551234567
                    ' becomes 1234567 and then 91234567. The number 4161234567 becomes 14161234567
                    ' and then 914161234567.
                    p = CleanNumber(p, False)

                    'remove local area code
                    If Left(p, 3) = p0 Then
                        p = Right(p, Len(p) - 3)
                    Else
                        p = p1 & p
                    End If

                    'add prefix all
                    If p2 <> "" Then
                        p = p2 & p
                    End If

                    iAnswer = CShort(ghsp.LINEDial(1, p, False, False))
                Case "mbread"
                    ghsp.MBMarkRead(lfile)
                    ' After marking read, runs the configured follow-up if one is set. A type of
                    ' "0" triggers an event by that name. Any other type runs the value as a
                    ' script, and only when it is not blank.
                    Select Case GetSettingWithFile("", "Settings", "runreadmsg", "", PluginINI)
                        Case ""
                            'Nothing to run
                        Case Else
                            Select Case GetSettingWithFile("", "Settings", "runreadmsgtype", "0", PluginINI)
                                Case "0"
                                    TriggerEvent_local(GetSettingWithFile("", "Settings", "runreadmsg", "", PluginINI), "", 0, "", False)
                                Case Else
                                    msg = GetSettingWithFile("", "Settings", "runreadmsg", "", PluginINI)
                                    If msg.Trim.Length > 0 Then
                                        TriggerRunScript(msg, True, 1, "", True, "", "", -1, "", Nothing, 0, True)
                                    End If
                            End Select
                    End Select
                Case "mbunread"
                    ghsp.MBMarkUnRead(lfile)
                    Select Case GetSettingWithFile("", "Settings", "rununreadmsg", "", PluginINI)
                        Case ""
                            'Nothing to run
                        Case Else
                            Select Case GetSettingWithFile("", "Settings", "rununreadmsgtype", "0", PluginINI)
                                Case "0"
                                    TriggerEvent_local(GetSettingWithFile("", "Settings", "rununreadmsg", "", PluginINI), "", 0, "", False)
                                Case Else
                                    msg = GetSettingWithFile("", "Settings", "rununreadmsg", "", PluginINI)
                                    If msg.Trim.Length > 0 Then
                                        TriggerRunScript(msg, True, 1, "", True, "", "", -1, "", Nothing, 0, True)
                                    End If
                            End Select

                    End Select
                Case "pausespkr"
                    gSpeech.REMSpeech.MEDIAFunction(media_operation_values.MEDIA_OP_PAUSE, "", gPhoneApp.gMessagePlaybackHost)
                Case "playallnew"
                    PlayAllNewMessages()
                Case "playspkr"

                    sbPhone.Reset()
                    Dim files As String
                    files = lfile.ToLower
                    ' Lowercases the path, and if no file exists there, tries the same name with
                    ' an .mp3 extension. That lets a converted recording play under its original
                    ' .wav name.
                    If Not (System.IO.File.Exists(files)) Then
                        files = Replace(files, ".wav", ".mp3")

                    End If

                    gSpeech.REMSpeech.MEDIAPlay(files, gPhoneApp.gMessagePlaybackHost)

                    ' wait while playing, at most 120 sec
                    Dim cnt As Integer = 0

                    ' Blocks the request until playback stops, polling every 500 ms. The counter
                    ' reaches exactly 120000 after 240 polls, so the wait is capped at two minutes
                    ' and then the message is marked read anyway.
                    Do While gSpeech.REMSpeech.MEDIAFunction(media_operation_values.MEDIA_OP_ISPLAYING, "", gPhoneApp.gMessagePlaybackHost) = "true"

                        System.Threading.Thread.Sleep(500)
                        cnt = cnt + 500
                        If cnt = 120000 Then
                            Exit Do
                        End If
                    Loop

                    ghsp.MBMarkRead(lfile)
                    Select Case GetSettingWithFile("", "Settings", "runplaymsg", "", PluginINI)
                        Case ""
                            'Nothing to run
                        Case Else
                            Select Case GetSettingWithFile("", "Settings", "runplaymsgtype", "0", PluginINI)
                                Case "0"
                                    TriggerEvent_local(GetSettingWithFile("", "Settings", "runplaymsg", "", PluginINI), "", 0, "", False)
                                Case Else
                                    msg = GetSettingWithFile("", "Settings", "runplaymsg", "", PluginINI)
                                    If msg.Trim.Length > 0 Then
                                        TriggerRunScript(msg, True, 1, "", True, "", "", -1, "", Nothing, 0, True)
                                    End If
                            End Select
                    End Select

                Case "stopspkr"
                    gSpeech.REMSpeech.MEDIAFunction(media_operation_values.MEDIA_OP_STOP, "", gPhoneApp.gMessagePlaybackHost)
                Case "unpause"
                    gSpeech.REMSpeech.MEDIAFunction(media_operation_values.MEDIA_OP_UNPAUSE, "", gPhoneApp.gMessagePlaybackHost)
                Case "vmailplay"
                    ' Streams the file to the client only when it resolves inside the messages
                    ' folder. The empty return tells the caller that the response was already
                    ' written, whether or not a file was sent.
                    If IsInMessagesPath(lfile) Then
                        SendAudioFile(state, lfile)
                    End If
                    Return ""

            End Select

            ' The add-to-phonebook pages still need a rendered edit form after an action. Every
            ' other action only needs an acknowledgement.
            If g <> "addphonebook" And g <> "addphonebook2" Then
                pt = 1
            End If
        End If

        ' `Val` turns a missing or non-numeric cookie into 0. `intUsePPC` ends up 1 only when the
        ' cookie is 3 and the request asked for the head style; in every other case it is 0.
        intUsePPC = CShort(Val(Global_Vars.gWebServer.GetCookieValue("touchpad_skin").Trim()))

        If intUsePPC = 3 And intHeadStyle = 1 Then
            intUsePPC = 1
        Else
            intUsePPC = 0
        End If

        If pt = 1 Then
            ' This "Ok" body is discarded further down when `ghsp` exists, because the `pt = 1`
            ' branch there resets the builder and returns the minimal page.
            sbPhone.Add("Ok")
        Else

            Select Case g
                Case "answer"
                    ' A missing or zero `curpos` starts the message list at position 1.
                    If iAnswer = 0 Then iAnswer = 1
                    q = answeringMachine(iAnswer)
                    msg = "Phone - Messages"
                    SaveSettingWithFile("Settings", strUserName & "lastpage", "answer", PluginINI)

                Case "callerid"
                    iCIDView = 1
                    ' Passes the sort column and direction from the query (or their defaults)
                    ' together with `confPage`, which the Caller ID view uses.
                    q = CallerIDBox(iCIDView, p1, p2, confPage)
                    msg = "Phone - Caller ID"
                    SaveSettingWithFile("Settings", strUserName & "lastpage", "callerid", PluginINI)

                Case "calleridoptions"
                    q = phoneCIDOptions()
                    bypageload = 1
                    msg = "Phone - Caller ID Options"
                    SaveSettingWithFile("Settings", strUserName & "lastpage", "callerid", PluginINI)

                Case "addtophonebook"
                    q = EditAddressBook("add", 0, "", "")
                    msg = "Phone - New Entry"
                    SaveSettingWithFile("Settings", strUserName & "lastpage", "phonebook", PluginINI)

                Case "mailbox"
                    bypageload = 1
                    q = ListVBox()
                    msg = "Phone - Mailbox Admin"

                Case "phonebook"
                    q = Phonebook(j)
                    msg = "Phone - Address Book"
                    SaveSettingWithFile("Settings", strUserName & "lastpage", "phonebook", PluginINI)
                Case "options"
                    bypageload = 1
                    q = phoneCIDOptions()
                    msg = "Phone - Options"
                Case "admin"
                    bypageload = 1
                    q = adminOpts()
                    msg = "Phone - Settings"
                Case "adminmenu"
                    bypageload = 1
                    msg = "Phone - Admin"
                Case "adminusers"
                    bypageload = 1
                    q = adminUsers()
                    msg = "Phone - User Admin"
                Case "addphonebook"
                    PhoneBookId = addphonebook(i, p, False)
                    ' `addphonebook` returns a positive id when an entry is available for editing.
                    ' Otherwise a blank add form is shown. The `addphonebook2` case differs only
                    ' by passing `True`.
                    If PhoneBookId > 0 Then
                        q = EditAddressBook("edit", PhoneBookId, "", "")
                    Else
                        q = EditAddressBook("add", 0, "", "")
                    End If
                    msg = "Edit Entry"
                    SaveSettingWithFile("Settings", strUserName & "lastpage", "phonebook", PluginINI)
                Case "addphonebook2"
                    PhoneBookId = addphonebook(i, p, True)
                    If PhoneBookId > 0 Then
                        q = EditAddressBook("edit", PhoneBookId, "", "")
                    Else
                        q = EditAddressBook("add", 0, "", "")
                    End If
                    msg = "Edit Entry"
                    SaveSettingWithFile("Settings", strUserName & "lastpage", "phonebook", PluginINI)
                Case "editphonebook"
                    ' `Val` yields 0 for a missing or non-numeric id, which falls back to the add
                    ' form.
                    PhoneBookId = CInt(Val(k))
                    If PhoneBookId > 0 Then
                        q = EditAddressBook("edit", PhoneBookId, "", "")
                    Else
                        q = EditAddressBook("add", 0, "", "")
                    End If
                    msg = "Edit Entry"
                    SaveSettingWithFile("Settings", strUserName & "lastpage", "phonebook", PluginINI)
                Case "simple"
                    q = "<html><head></head><body>HomeSeer Phone</body></html>"
                    pt = 1
                ' An unknown or absent page shows the messages list from the first position.
                Case Else
                    q = answeringMachine(1)
                    msg = "Phone - Messages"
                    SaveSettingWithFile("Settings", strUserName & "lastpage", "answer", PluginINI)
            End Select

            ' Head-style requests get the touch menus and, further down, generated headers. Other
            ' requests get the standard title bar, a spacer, and the phone menu titled with `msg`.
            If intHeadStyle = 1 Then
                If intUsePPC = 1 Then
                    sbPhone.Add(phoneMenuPPC)
                Else
                    sbPhone.Add(phoneMenuTP)
                End If
            Else
                sbPhone.Add(confPage.AddTitleBar(msg, state.UserName, False))
                sbPhone.Add("<img border=""0"" src=""/images/HomeSeer/ui/5-x-5_trans_spacer.gif"">")
                sbPhone.Add("<br>")
                sbPhone.Add(phoneMenu(msg))
            End If

            ' Set only by the options, admin, and mailbox pages, so those pages also show the
            ' admin submenu.
            If bypageload = 1 Then
                If intHeadStyle = 1 Then
                    sbPhone.Add(phoneAdminMenuTP)
                Else
                    sbPhone.Add(phoneAdminMenu(msg))
                End If
            End If

            sbPhone.Add("<br>")
            sbPhone.Add("<img border=""0"" src=""/images/HomeSeer/ui/5-x-5_trans_spacer.gif"">")
            sbPhone.Add("<br>")

            sbPhone.Add(q)

            ' `BuildHeaders` gets the finished body so the headers can be derived from it, and the
            ' headers are then placed before that body.
            If intHeadStyle = 1 Then
                n = sbPhone.value
                sbPhone.Reset()
                sbPhone.Add(BuildHeaders(n))
                sbPhone.Add(n)
            End If
        End If

        ' When the phone service is not running, the response is only this plain sentence, with no
        ' page markup.
        If ghsp Is Nothing Then
            t = "HomeSeer Phone Is Not Running.  Please set HomeSeer to Launch HomeSeer Phone at startup, then re-start HomeSeer."
        Else
            If pt = 1 Then
                p = "<html><head></head><body>HomeSeer Phone</body></html>"

                sbPhone.Reset()
                sbPhone.Add(BuildHeaders(p))
                sbPhone.Add(p)
                t = sbPhone.value

            Else
                ' Normal pages are wrapped by the shared page builder, which produces the final
                ' HTML.
                confPage.AddBody(sbPhone.value)
                t = confPage.BuildPage
            End If
        End If

        sbPhone.Reset()
        sbPhone = Nothing
        Return t

    End Function

    ''' <summary>
    ''' Resolves both the messages folder and the requested file to absolute paths, then checks the
    ''' folder prefix without regard to case. An empty folder setting means the current directory.
    ''' The trailing separator keeps sibling folders from matching: with base C:\Msgs,
    ''' C:\Msgs2\a.wav fails, and C:\Msgs\..\x.wav resolves to C:\x.wav and also fails. Any
    ''' exception during path resolution returns False.
    ''' </summary>
    Private Function IsInMessagesPath(ByVal file As String) As Boolean
        Try
            If String.IsNullOrEmpty(file) Then Return False
            Dim baseDir As String = gPhoneApp.gMessagesPath
            If String.IsNullOrEmpty(baseDir) Then baseDir = "."
            baseDir = Path.GetFullPath(baseDir)
            If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                baseDir &= Path.DirectorySeparatorChar
            End If
            Dim fullFile As String = Path.GetFullPath(file)
            Return fullFile.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

End Module
