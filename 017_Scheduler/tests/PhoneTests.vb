' These tests drive the phone system through a TCP connection to the control port of its single
' configured line, sending what the telephone line would and reading back what the program told
' the line to do. The fixture's constructor prepares the program folder and the phone settings,
' adds the trigger events, starts PhoneApp and then opens the connection. The settings are written
' before PreInit and Init read them, and the contact is saved between PreInit and Init. A
' background thread collects every line the device reports, and Reported searches those lines.
' Every test shares the one fixture through the "Phone" collection, and each test's constructor
' calls Reset so that the line is idle before the test starts.
Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes

''' <summary>
''' The core's phone system against the phone device stand-in (stubs/PhoneDevice, the PCI voice card
''' on a loopback control port): one line configured in the phone settings, the address book with
''' one contact, and events (group "Phone tests") with phone triggers (caller id available, message
''' left, digits 5).
''' The line's device is driven as the telephone line would: RING, CID name|number, DTMF, HANGUP.
''' </summary>
Public Class PhoneFixture
    Implements IDisposable

    ''' <summary>
    ''' The PhoneApp the fixture starts, registers as PhoneGlobals.gPhoneApp and shuts down in
    ''' Dispose.
    ''' </summary>
    Public ReadOnly App As PhoneApp
    Public ReadOnly Line As hspLine
    ''' <summary>
    ''' Each of the three events has a counter action named after it, and the tests watch its
    ''' Last_Trigger_Time.
    ''' </summary>
    Public ReadOnly CidEvent As EventClass
    Public ReadOnly MessageEvent As EventClass
    Public ReadOnly DtmfEvent As EventClass
    Public ReadOnly ProgramFolder As String
    ''' <summary>
    ''' The connection to the line's device; closing it in Dispose ends the reader thread's
    ''' ReadLine.
    ''' </summary>
    Private ReadOnly mDevice As TcpClient
    Private ReadOnly mWriter As StreamWriter
    ''' <summary>
    ''' Every line the device reported, in arrival order. The reader thread adds to it and Reported
    ''' reads it, both under a lock on the list itself. Nothing clears it, so a report from an
    ''' earlier test still matches.
    ''' </summary>
    Private ReadOnly mReports As New List(Of String)

    Public Sub New()
        ' The trailing separator is trimmed; PhoneApp.gExePath is given this same value.
        ProgramFolder = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
        ' the answer scripts of the lines (017_Scheduler/ivr) in the program folder
        Dim ivr As String = Path.Combine(ProgramFolder, "ivr")
        ' Every answer script in the repository's ivr folder is copied here, and an existing copy
        ' is overwritten, so a rerun picks up edited scripts.
        Directory.CreateDirectory(ivr)
        For Each f As String In Directory.GetFiles(Path.Combine(RepoRoot, "017_Scheduler", "ivr"))
            File.Copy(f, Path.Combine(ivr, Path.GetFileName(f)), True)
        Next
        ' the phone data of an earlier run (the other settings of the folder stay)
        If Directory.Exists(Path.Combine(ProgramFolder, "Data", "HSPhone")) Then Directory.Delete(Path.Combine(ProgramFolder, "Data", "HSPhone"), True)
        ' Only these two files go; the rest of Config is kept for the other settings.
        For Each f As String In New String() {"messages.xml", "messages.bak"}
            If File.Exists(Path.Combine(ProgramFolder, "Config", f)) Then File.Delete(Path.Combine(ProgramFolder, "Config", f))
        Next

        ' Console logging is on only when the variable is exactly "1".
        Global_Utils.LogToConsole = (Environment.GetEnvironmentVariable("SCHEDULER_TEST_LOG") = "1")
        ' Event processing must be on and start-up marked finished, or the phone triggers would
        ' not run their events.
        Global_Vars.gEnableEventProcessing = True
        Global_Vars2.gStartingUp = False
        ' The application object is shared with the other test classes, so it is created only when
        ' none exists yet.
        If Global_Vars.hsiface Is Nothing Then Global_Vars.hsiface = New hsapplication

        ' the Config folder, as the program makes it at start (SC_main.StartUp_OpenSettings) before any setting is written
        Directory.CreateDirectory(Path.Combine(ProgramFolder, "Config"))
        ' Key Line1 of section HSPhone names the line, and the line's own options go in the
        ' section with that name ("Test Line"). All of them must be on disk before PreInit and
        ' Init read them.
        SaveSettingWithFile("HSPhone", "Line1", "Test Line", PhoneApp.PHONE_INI)
        SaveSettingWithFile("HSPhone", "gMinRecordTime", "1", PhoneApp.PHONE_INI)
        SaveSettingWithFile("Test Line", "gModemName", "hspci", PhoneApp.PHONE_INI)
        SaveSettingWithFile("Test Line", "gModemType", "Digium1", PhoneApp.PHONE_INI)
        ' With two rings configured, the tests that expect an answer send RING twice.
        SaveSettingWithFile("Test Line", "gNumRings", "2", PhoneApp.PHONE_INI)
        SaveSettingWithFile("Test Line", "gRecordMP3", "0", PhoneApp.PHONE_INI)
        SaveSettingWithFile("Test Line", "ControlPort", "0", PhoneApp.PHONE_INI)

        ' The events are added before the phone system starts, and all of them go into the "Phone
        ' tests" group.
        CidEvent = AddPhoneEvent("Phone test caller id", 3, "")
        MessageEvent = AddPhoneEvent("Phone test message", 6, "")
        DtmfEvent = AddPhoneEvent("Phone test digits", 11, "5")

        ' as SC_main.StartUp_HSPhone starts the phone system
        App = New PhoneApp
        PhoneGlobals.gPhoneApp = App
        PhoneApp.gExePath = ProgramFolder
        PhoneApp.hs = Global_Vars.hsiface
        ' The hsp object is given the app before PreInit, so address book calls made through it
        ' reach this app.
        PhoneGlobals.ghsp = New hsp With {.gPhoneApp = App}
        App.PreInit()
        ' The contact is created after PreInit and saved before Init. Its home number has the same
        ' digits as the caller id that the tests send, so calls from 5551234567 match Bob Smith.
        Dim c As clsContact = PhoneGlobals.ghsp.ADRNew()
        c.First = "Bob"
        c.Last = "Smith"
        c.home_phone = "555-123-4567"
        c.cidflags = 2
        PhoneGlobals.ghsp.ADRSave()
        App.Init()

        ' Read only after Init, which sets up the line and its control port.
        Line = App.GetLineRef(1)
        mDevice = New TcpClient("127.0.0.1", Line.gControlPort)
        mWriter = New StreamWriter(mDevice.GetStream())
        Dim reader As New StreamReader(mDevice.GetStream())
        ' Reads until ReadLine returns Nothing because the stream closed, or until it throws.
        ' Errors are swallowed so that closing the connection in Dispose ends the thread quietly.
        ' As a background thread it does not keep the test process alive.
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              Do
                                                  Dim l As String = reader.ReadLine()
                                                  If l Is Nothing Then Exit Do
                                                  SyncLock mReports
                                                      mReports.Add(l)
                                                  End SyncLock
                                              Loop
                                          Catch ex As Exception
                                          End Try
                                      End Sub)
        t.IsBackground = True
        t.Start()
        ' The first command to the device, sent once for all tests through the same Send path.
        Send("TIMESCALE 10")
    End Sub

    ''' <summary>
    ''' Walks up from the output folder to the first folder that contains 017_Scheduler. If none is
    ''' found, d becomes Nothing and reading FullName throws.
    ''' </summary>
    Public Shared ReadOnly Property RepoRoot As String
        Get
            Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            Do While d IsNot Nothing AndAlso Not Directory.Exists(Path.Combine(d.FullName, "017_Scheduler"))
                d = d.Parent
            Loop
            Return d.FullName
        End Get
    End Property

    ''' <summary>
    ''' Finds or creates the "Phone tests" group, then adds an event with one phone trigger and one
    ''' counter action named after the event. Names are not checked, so calling it twice with the
    ''' same name adds two events. Events added by a test stay for the rest of the run.
    ''' </summary>
    Friend Shared Function AddPhoneEvent(ByVal name As String, ByVal subType As Integer, ByVal digits As String, Optional ByVal line As Integer = 1) As EventClass
        Dim g As EventGroup = Global_Vars2.EventManager.GetEvGroup("Phone tests")
        If g Is Nothing Then
            g = New EventGroup
            g.Group = "Phone tests"
            Global_Vars2.EventManager.AddGroup(g)
        End If
        Dim ev As New EventClass
        ev.Name = name
        ev.SetEvGroup = g.Ref
        Dim trig As New EvTrig_PHONE
        trig.TriggerSubType = subType
        trig.dtmf = digits
        ' phone_line is not public, so it is set by reflection. If the field is renamed, GetField
        ' returns Nothing and this line throws.
        GetType(EvTrig_PHONE).GetField("phone_line", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(trig, line)
        ev.Triggers.Add(trig)
        Dim act As New EvACT_COUNTER
        act.CounterName = name
        ev.Actions.Add(act)
        Global_Vars2.EventManager.AddEvent(ev)
        Return ev
    End Function

    ''' <summary>Sends a command to the line's device (what happens on the telephone line).</summary>
    Public Sub Send(ByVal command As String)
        ' Flush sends the line at once. The 150 ms pause gives the program time to handle each
        ' command before the next one arrives.
        mWriter.WriteLine(command)
        mWriter.Flush()
        Threading.Thread.Sleep(150)
    End Sub

    ''' <summary>True once the device reported a line starting with text (what the program made it do).</summary>
    Public Function Reported(ByVal text As String) As Boolean
        SyncLock mReports
            ' A prefix match, so Reported("RECORD ") holds for any RECORD report, whatever follows
            ' it.
            Return mReports.Exists(Function(r) r.StartsWith(text))
        End SyncLock
    End Function

    ''' <summary>Ends any call and waits until the line waits for the next one.</summary>
    Public Sub Reset()
        ' Only a line in a call is reset. The result of WaitFor is ignored, so a line that does
        ' not settle within the wait does not fail the test by itself.
        If Line.gLineStatus <> hspLine.line_status_values.LINE_IDLE AndAlso Line.gLineStatus <> hspLine.line_status_values.LINE_NOT_CONNECTED Then Line.LineReset()
        EngineHarness.WaitFor(Function() Line.gLineStatus = hspLine.line_status_values.LINE_IDLE OrElse Line.gLineStatus = hspLine.line_status_values.LINE_NOT_CONNECTED, 5)
    End Sub

    ''' <summary>
    ''' Errors from closing the device are swallowed so that ShutDown still runs.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            mDevice.Close()
        Catch ex As Exception
        End Try
        App.ShutDown()
    End Sub

End Class

''' <summary>
''' xUnit creates one PhoneFixture for every class in the "Phone" collection and runs their tests
''' one at a time, which the shared line needs.
''' </summary>
<CollectionDefinition("Phone")>
Public Class PhoneCollection
    Implements ICollectionFixture(Of PhoneFixture)
End Class

<Collection("Phone")>
Public Class PhoneTests

    Private ReadOnly F As PhoneFixture

    Public Sub New(ByVal fixture As PhoneFixture)
        F = fixture
        ' Runs before every test, so each one starts with the line idle or not connected.
        F.Reset()
    End Sub

    <Fact>
    Public Sub Call_rings_the_line_and_caller_id_reaches_the_call_log_and_its_trigger()
        ' The trigger checks accept a trigger time up to one second before this moment.
        Dim start As Date = Now
        F.Send("RING")
        ' The device takes the name and the number separated by "|". The call log writes the name
        ' as "Smith Bob", while the last caller setting takes the address book's "Bob Smith".
        F.Send("CID SMITH BOB|5551234567")
        Assert.True(EngineHarness.WaitFor(Function() F.CidEvent.Last_Trigger_Time >= start.AddSeconds(-1), 5), "the caller id trigger did not fire")
        Assert.Equal(hspLine.line_status_values.LINE_RINGING, F.Line.gLineStatus)
        Assert.Equal("5551234567", F.Line.gCIDInfo.Number)
        Dim log As String = File.ReadAllText(Path.Combine(F.ProgramFolder, "Data", "HSPhone", "Callers.log"))
        ' The name and number of the call log entry come from the CID command sent above.
        Assert.Contains("~!~Caller ID~!~Line 1 Number: 5551234567 Name: Smith Bob", log)
        ' the address book's name is the last caller's name
        Assert.Equal("Bob Smith", Uri.UnescapeDataString(GetSettingWithFile("", "LastCaller-1", "CIDName", "", PhoneApp.PHONE_INI).Replace("+", " ")))
        ' The call was never answered, so the line is reset here as well as by the next
        ' constructor.
        F.Line.LineReset()
    End Sub

    <Fact>
    Public Sub A_call_fires_a_caller_id_trigger_set_to_any_line()
        ' The test passes -9 as the line number. The event stays in the group for all later tests.
        Dim anyLine As EventClass = PhoneFixture.AddPhoneEvent("Phone test caller id on any line", 3, "", -9)
        Dim start As Date = Now
        F.Send("RING")
        F.Send("CID SMITH BOB|5551234567")
        Assert.True(EngineHarness.WaitFor(Function() anyLine.Last_Trigger_Time >= start.AddSeconds(-1), 5), "the any line caller id trigger did not fire")
        F.Line.LineReset()
    End Sub

    <Fact>
    Public Sub A_message_left_is_saved_in_the_mailbox_and_listed()
        Dim start As Date = Now
        ' The message count is taken before the call so that the check below looks for exactly one
        ' new message.
        Dim mb As clsMailbox = PhoneGlobals.ghsp.MBGetDefault()
        Dim before As Integer = mb.total_messages
        F.Send("RING")
        F.Send("CID SMITH BOB|5551234567")
        ' The second ring reaches the two rings set for the line, and the test then waits for the
        ' ANSWER report.
        F.Send("RING")
        Assert.True(EngineHarness.WaitFor(Function() F.Reported("ANSWER"), 5), "the call was not answered")
        ' no digits: after the greeting and the wait for a key the message is recorded
        Assert.True(EngineHarness.WaitFor(Function() F.Reported("RECORD "), 15), "no recording started")
        ' A predicate that never holds just waits three seconds, so the recording runs before
        ' HANGUP; the fixture set gMinRecordTime to 1.
        EngineHarness.WaitFor(Function() False, 3)
        F.Send("HANGUP")
        Assert.True(EngineHarness.WaitFor(Function() mb.total_messages = before + 1, 5), "the message is not in the mailbox")
        ' The message at index Count is taken as the newest one.
        Dim msg As clsMessageFile = CType(mb.messages(mb.messages.Count), clsMessageFile)
        Assert.Equal("5551234567", msg.CIDNumber)
        Assert.False(msg.HasBeenRead)
        ' gMessagesPath and the file name are joined with no separator in between.
        Assert.True(File.Exists(F.App.gMessagesPath & msg.FileName))
        ' the saved mailboxes list it (as the phone pages and the next start read them)
        Assert.Contains(msg.FileName, File.ReadAllText(Path.Combine(F.ProgramFolder, "Config", "messages.xml")))
        ' The trigger is checked only after the message is saved and listed.
        Assert.True(EngineHarness.WaitFor(Function() F.MessageEvent.Last_Trigger_Time >= start.AddSeconds(-1), 5), "the message trigger did not fire")
    End Sub

    <Fact>
    Public Sub A_touch_tone_command_runs_its_event()
        Dim start As Date = Now
        F.Send("RING")
        F.Send("RING")
        ' Waits for the connected status instead of the ANSWER report.
        Assert.True(EngineHarness.WaitFor(Function() F.Line.gLineStatus = hspLine.line_status_values.LINE_CONNECTED, 5), "the call was not answered")
        F.Send("DTMF 5#")
        Assert.True(EngineHarness.WaitFor(Function() F.DtmfEvent.Last_Trigger_Time >= start.AddSeconds(-1), 5), "the event of the digits did not run")
        ' the answer script says good bye and hangs up
        Assert.True(EngineHarness.WaitFor(Function() F.Line.gLineStatus = hspLine.line_status_values.LINE_IDLE, 5))
    End Sub

    ''' <summary>The phone pages' form data, as the web server reads it from a request.</summary>
    Private Shared Function Form(ByVal data As String) As StateObject
        ' A web server is created only if none exists. GetFormData parses the URL-encoded string
        ' into the state's form data.
        If Global_Vars.gWebServer Is Nothing Then Global_Vars.gWebServer = New Web_Server
        Dim state As New StateObject
        Global_Vars.gWebServer.GetFormData(data, state)
        Return state
    End Function

    <Fact>
    Public Sub Saving_a_contact_from_its_edit_form_keeps_its_misc_1_field()
        Dim c As clsContact = PhoneGlobals.ghsp.ADRNew()
        Try
            ' editid is the new contact's Ref, so the posted fields apply to that contact.
            Web_UI_Phone.PhoneWebPostHandle(Web_Server.confPage, Form("editentry=Save&editid=" & c.Ref.ToString & "&first=Ann&last=Lee&misc1=Gate4"))
            Assert.Equal("Lee", c.Last)
            Assert.Equal("Gate4", c.Misc1)
        Finally
            ' The contact is deleted so that the shared address book again holds only Bob Smith.
            PhoneGlobals.ghsp.ADRDeleteByRef(c.Ref)
        End Try
    End Sub

    <Fact>
    Public Sub Page_permissions_are_saved_only_by_a_user_who_may_open_the_user_admin_page()
        ' The current user is saved here and restored in Finally, since other tests read it.
        Dim keepUser As Users = Global_Vars2.gCurrentUserObj
        Dim post As String = "pagepermissionsave=Save+Changes&selecteduser=phoneguest&page_admin=1"
        Try
            Global_Vars2.gCurrentUserObj = New Users With {.username = "phoneguest", .password = "guest", .Rights = Users.UserRights.vNormal}
            Web_UI_Phone.PhoneWebPostHandle(Web_Server.confPage, Form(post))
            ' The default given for a missing key is also "0", so this check holds whether the
            ' normal user's post left the setting alone or never wrote it.
            Assert.Equal("0", GetSettingWithFile("", "permission_phoneguest", "page_admin", "0", PhoneApp.PHONE_INI))
            Global_Vars2.gCurrentUserObj = New Users With {.username = "phoneadmin", .password = "admin", .Rights = Users.UserRights.vAdmin}
            ' The admin is also put in the user list, under its lock, because the check reads the
            ' user list as well as the current user.
            SyncLock Global_Lists.UserList.SyncRoot
                Global_Lists.UserList("phoneadmin") = Global_Vars2.gCurrentUserObj
            End SyncLock
            Web_UI_Phone.PhoneWebPostHandle(Web_Server.confPage, Form(post))
            Assert.Equal("1", GetSettingWithFile("", "permission_phoneguest", "page_admin", "0", PhoneApp.PHONE_INI))
        Finally
            ' Sets the permission back to "0" so that a run always starts from it.
            SaveSettingWithFile("", "permission_phoneguest", "page_admin", "0", PhoneApp.PHONE_INI)
            SyncLock Global_Lists.UserList.SyncRoot
                Global_Lists.UserList.Remove("phoneadmin")
            End SyncLock
            Global_Vars2.gCurrentUserObj = keepUser
        End Try
    End Sub

    <Fact>
    Public Sub The_caller_id_page_shows_the_latest_call_of_a_long_call_log()
        Dim log As String = Path.Combine(F.ProgramFolder, "Data", "HSPhone", "Callers.log")
        ' Nothing marks a log that did not exist, so Finally deletes the file instead of restoring
        ' it.
        Dim kept As String = If(File.Exists(log), File.ReadAllText(log), Nothing)
        Dim keepExePath As String = Global_Vars2.gExePath
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(log))
            Dim calls As New Text.StringBuilder
            ' 33,000 old entries, then one newest entry at the end of the file.
            For i As Integer = 1 To 33000
                calls.Append(Now.ToString & " ~!~Caller ID~!~Line 1 Number: 5550000001 Name: Old Caller" & vbCrLf)
            Next
            calls.Append(Now.ToString & " ~!~Caller ID~!~Line 1 Number: 5559876543 Name: Latest Caller" & vbCrLf)
            File.WriteAllText(log, calls.ToString)
            ' The page reads the log below Global_Vars2.gExePath, so that path is pointed at the
            ' program folder.
            Global_Vars2.gExePath = F.ProgramFolder
            Assert.Contains("Latest Caller", Web_UI_Phone.BuildPhoneWebPage(Web_Server.confPage, Form("page=callerid")))
        Finally
            Global_Vars2.gExePath = keepExePath
            If kept Is Nothing Then File.Delete(log) Else File.WriteAllText(log, kept)
        End Try
    End Sub

    <Fact>
    Public Sub An_answer_script_speaks_the_callers_second_custom_field_and_branches_on_not_equal()
        Dim script As String = Path.Combine(F.ProgramFolder, "ivr", "phone_mend_test.txt")
        ' The test expects the script to speak the second custom field. It also expects the IF
        ' line to take its last part when $DTMF_COUNT is 0, because no key is pressed during the
        ' call.
        File.WriteAllText(script, "ADDRESS_MATCH:$CID_NUMBER;GOTO:MATCHED;SPEAK:no match" & vbCrLf &
                                  "LABEL:MATCHED" & vbCrLf &
                                  "SPEAK:field two is $ADDRBOOK_CUSTOM2" & vbCrLf &
                                  "IF:$DTMF_COUNT<>0;SPEAK:keys were pressed;SPEAK:no keys were pressed" & vbCrLf &
                                  "HANGUP:" & vbCrLf)
        Dim bob As clsContact = Nothing
        ' If Bob Smith is missing, bob stays Nothing and the assignments in Finally throw.
        For Each c As clsContact In PhoneApp.AddressBook
            If c.First = "Bob" AndAlso c.Last = "Smith" Then bob = c
        Next
        Dim keepScript As String = F.Line.gAnswerScript
        Try
            ' The first field gets a different value, so speaking the wrong field would give
            ' "north gate".
            bob.custom1 = "north gate"
            bob.custom2 = "south gate"
            ' Only the file name is set; the script was written to the program folder's ivr
            ' folder.
            F.Line.gAnswerScript = "phone_mend_test.txt"
            F.Send("RING")
            F.Send("CID SMITH BOB|5551234567")
            F.Send("RING")
            Assert.True(EngineHarness.WaitFor(Function() F.Reported("ANSWER"), 5), "the call was not answered")
            Assert.True(EngineHarness.WaitFor(Function() F.Reported("SPEAK field two is "), 10), "the script did not speak the field")
            ' The prefix wait followed by the exact check makes a wrong field value fail with its
            ' own message.
            Assert.True(F.Reported("SPEAK field two is south gate"), "the second custom field was not spoken")
            Assert.True(EngineHarness.WaitFor(Function() F.Reported("SPEAK no keys were pressed"), 10), "IF with <> took no branch")
            Assert.False(F.Reported("SPEAK keys were pressed"))
        Finally
            bob.custom1 = ""
            bob.custom2 = ""
            F.Line.gAnswerScript = keepScript
            ' Resets the line and deletes the script so that later tests answer with the line's
            ' own script.
            F.Line.LineReset()
            File.Delete(script)
        End Try
    End Sub

    <Fact>
    Public Sub The_dial_command_of_a_contacts_second_cell_phone_dials_that_number()
        Dim c As clsContact = PhoneGlobals.ghsp.ADRNew()
        Try
            c.First = "Ann"
            c.Last = "Lee"
            c.flags = 1
            c.cell_phone = "5550000001"
            c.cell_phone_2 = "5550000002"
            ' Rebuilds the dial commands so that the grammar includes the new contact. The grammar
            ' is private, so it is read by reflection.
            F.Line.BuildDialCommands()
            Dim grammar As String = CStr(GetType(hspLine).GetField("mDialGrammar", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(F.Line))
            ' The apostrophe is written as &apos; in the grammar, so the pattern contains that
            ' entity.
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(grammar, "VAL=""(\d+)"">Ann Lee&apos;s Second Cell Phone<")
            Assert.True(m.Success, "no dial command for the second cell phone")
            ' as the outgoing call reads the value: the second cell phone band, then the contact's place
            Dim value As Integer = CInt(m.Groups(1).Value)
            Assert.InRange(value, Global_Vars2.VC_DIAL_START_C2 + 1, Global_Vars2.VC_DIALRAW_START - 1)
            ' The dialed value minus VC_DIAL_START_C2 gives the contact's place. For example, a
            ' VAL of VC_DIAL_START_C2 + 3 names AddressBook(3).
            Assert.Equal("5550000002", CType(PhoneApp.AddressBook(value - Global_Vars2.VC_DIAL_START_C2), clsContact).cell_phone_2)
        Finally
            PhoneGlobals.ghsp.ADRDeleteByRef(c.Ref)
        End Try
    End Sub

    <Fact>
    Public Sub Two_phrases_heard_before_the_recognition_thread_wakes_are_both_taken()
        ' The queue and its wake-up event are private, so both are read by reflection.
        Dim queue As Queue = CType(GetType(hspLine).GetField("VRRecoQueue_INTERNAL", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(F.Line), Queue)
        Dim heard As Threading.ManualResetEvent = CType(GetType(hspLine).GetField("VRRecoThreadEvent", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(F.Line), Threading.ManualResetEvent)
        Try
            ' two recognitions enqueue and set the event before the thread runs: one wake-up
            queue.Enqueue(New clsVR.RecognitionInfo With {.Raw_Phrase = "first phrase", .Parsed_Phrase = "first phrase"})
            queue.Enqueue(New clsVR.RecognitionInfo With {.Raw_Phrase = "second phrase", .Parsed_Phrase = "second phrase"})
            ' One Set follows two enqueues. gVRPhrase reaches "second phrase" only if the woken
            ' thread takes every queued item, not just one per wake-up.
            heard.Set()
            Assert.True(EngineHarness.WaitFor(Function() F.Line.gVRPhrase = "second phrase", 5), "the second phrase was left in the queue")
        Finally
            ' Cleared so that the phrase does not carry over into later tests.
            F.Line.gVRPhrase = ""
        End Try
    End Sub

    <Fact>
    Public Sub A_recording_on_the_usb_line_box_stops_at_its_maximum_time()
        Dim box As New w2cdll
        Dim wav As String = Path.Combine(F.ProgramFolder, "w2c_record_test.wav")
        ' Init is expected to return 0.
        Assert.Equal(0, box.Init())
        Try
            ' Recording starts with a maximum of 1; the 2.5 second sleep outlasts it, so the file
            ' size shows where the recording stopped.
            box.StartRecord(wav, 1)
            Threading.Thread.Sleep(2500)
            box.StopRecording()
            ' one second of 8 kHz 16 bit mono after the 44 byte header
            Assert.Equal(44 + 8000 * 2, New FileInfo(wav).Length)
        Finally
            box.ShutDown()
            File.Delete(wav)
        End Try
    End Sub

End Class
