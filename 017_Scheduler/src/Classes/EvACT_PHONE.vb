' Defines a scheduler action that works a telephone line: it shows its settings as web controls,
' reads them back from a posted form, and when run carries out the chosen phone operation. BuildUI
' and ProcessPostUI share the phone_* fields; BuildUI reads them for display and ProcessPostUI
' overwrites them from posted values whose decoded action ID matches. Handle finds the owning
' event through evRef, then acts on the modem for phone_line_number. If the line is busy, a dial
' or internal ring is not attempted; it is copied into a new event timed 60 seconds later and
' flagged DEL_AFTER_TRIG and DELAYED_ACTION.
Imports System.Web.HttpUtility
Imports System.Text

Namespace Classes
    ''' <summary>
    ''' Because the class is Serializable, its fields, including the phone_* settings below, are
    ''' stored with the saved action.
    ''' </summary>
    <Serializable()> Public Class EvACT_PHONE
        Implements EvAct_BASE

        ''' <summary>
        ''' Reference of the event that owns this action; Handle uses it to find that event and its
        ''' name.
        ''' </summary>
        Dim mvarevref As Integer
        Private mvaraction_order As Integer
        Private mvarTriggerGroupID As Short
        Private mvarMessage As String = ""
        ''' <summary>
        ''' Bit set of evActMISC flags, changed through Misc_Set, Misc_Clear and the Misc property.
        ''' </summary>
        Private mvar_aMisc As UInt32
        Private mvarActionAdvanced As Boolean

        ''' <summary>
        ''' Selects which branch of BuildUI and Handle runs; the remaining phone_* fields only
        ''' matter for the action that uses them.
        ''' </summary>
        Public phone_action As PHONE_ACTION_VALUES
        Public phone_ring_count As Integer
        Public phone_greeting As String = ""
        Public phone_dial_number As String = ""
        Public phone_dial_speak As String = ""
        Public phone_ring_timeout As Integer
        Public phone_ring_speak As String = ""
        Public phone_ring_on_time As Integer
        Public phone_ring_off_time As Integer
        ''' <summary>
        ''' Line number passed to gPhoneApp.LineIndex to pick the modem that Handle drives.
        ''' </summary>
        Public phone_line_number As Integer

        ''' <summary>
        ''' Never hands out Nothing: a Nothing value is stored as an empty string, and the getter
        ''' also repairs a Nothing field before returning it.
        ''' </summary>
        Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
            Get
                If IsNothing(mvarMessage) Then
                    mvarMessage = ""
                End If
                Return mvarMessage
            End Get
            Set(ByVal value As String)
                If IsNothing(value) Then
                    mvarMessage = ""
                Else
                    mvarMessage = value
                End If
            End Set
        End Property
        Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
            Get
                Return "Control the Telephone"
            End Get
        End Property

        Sub New()

        End Sub

#Region "Misc Functions"
        ''' <summary>
        ''' True when any bit of CheckMisc is set, not only when all of them are; e.g. flags 5
        ''' checked against 4 gives True.
        ''' </summary>
        Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            If ((mvar_aMisc And CheckMisc) <> 0) Then
                MiscCheck = True
            Else
                MiscCheck = False
            End If
        End Function
        ''' <summary>
        ''' ORs the bits in, so flags already set stay set.
        ''' </summary>
        Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set

            mvar_aMisc = mvar_aMisc Or Misc

        End Sub
        ''' <summary>
        ''' ANDs with the complement, clearing only the given bits and leaving the others unchanged.
        ''' </summary>
        Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear

            mvar_aMisc = (mvar_aMisc And Not Misc)

        End Sub

        ''' <summary>
        ''' Replaces the whole bit set at once, unlike Misc_Set and Misc_Clear, which only change
        ''' the bits they are given.
        ''' </summary>
        Public Property Misc() As UInteger Implements EvAct_BASE.Misc
            Get

                Return mvar_aMisc

            End Get
            Set(ByVal value As UInteger)

                mvar_aMisc = value

            End Set
        End Property
            Public Property evRef() As Integer Implements EvAct_BASE.evRef
                Get
                    evRef = mvarevref
                End Get
                Set(ByVal value As Integer)
                    mvarevref = value
                End Set
            End Property
        Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
            Get
                Action_Order = mvaraction_order
            End Get
            Set(ByVal value As Integer)
                mvaraction_order = value
            End Set
        End Property
        Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
            Get
                Return ACTION_TYPE.ACTION_PHONE
            End Get
        End Property
#End Region

        Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                Return mvarActionAdvanced
            End Get
            Set(ByVal value As Boolean)
                mvarActionAdvanced = value
            End Set
        End Property

        ''' <summary>
        ''' Reading this property also brings the ACTION_CONFIGURED bit in Misc into line with the
        ''' value it returns.
        ''' </summary>
        Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                Dim configured As Boolean = False


                If configured Then
                    Misc_Set(evActMISC.ACTION_CONFIGURED)
                Else
                    Misc_Clear(evActMISC.ACTION_CONFIGURED)
                End If
                Return configured
            End Get
        End Property

#Region "Web page UI implementation"
        ''' <summary>
        ''' Builds the action's HTML: the action drop-down always, then only the text boxes for the
        ''' currently selected phone_action. For example, with DIAL_NUMBER it renders the list plus
        ''' the Number and Speak boxes.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
            Dim stb As New StringBuilder
            Try
                Dim sIfCmd As clsJQuery.jqDropList
                Dim txtPhoneringcount As clsJQuery.jqTextBox
                Dim txtGreeting As clsJQuery.jqTextBox
                Dim txtPhoneRingOnTime As clsJQuery.jqTextBox
                Dim txtPhoneRingOffTime As clsJQuery.jqTextBox
                Dim txtPhoneRingTimeout As clsJQuery.jqTextBox
                Dim txtPhoneRingSpeak As clsJQuery.jqTextBox
                Dim txtPhoneDialNumber As clsJQuery.jqTextBox
                Dim txtPhoneDialSpeak As clsJQuery.jqTextBox

                ' Each control ID is a base name joined to sUnique; ProcessPostUI relies on those
                ' base names, such as "controlphone", to route posted values.
                sIfCmd = New clsJQuery.jqDropList("controlphone" & sUnique, "Events", True)
                ' Exactly one item is marked selected, the one equal to phone_action, so the list
                ' reopens on the saved choice.
                sIfCmd.AddItem("", PHONE_ACTION_VALUES.NO_ACTION, IIf(phone_action = PHONE_ACTION_VALUES.NO_ACTION, True, False))
                sIfCmd.AddItem("Set # Rings to Answer", PHONE_ACTION_VALUES.SET_RINGS_TO_ANSWER, IIf(phone_action = PHONE_ACTION_VALUES.SET_RINGS_TO_ANSWER, True, False))
                sIfCmd.AddItem("Set Default Greeting", PHONE_ACTION_VALUES.SET_DEFAULT_GREETING, IIf(phone_action = PHONE_ACTION_VALUES.SET_DEFAULT_GREETING, True, False))
                sIfCmd.AddItem("Ring Internal Phones", PHONE_ACTION_VALUES.RING_INTERNAL_PHONES, IIf(phone_action = PHONE_ACTION_VALUES.RING_INTERNAL_PHONES, True, False))
                sIfCmd.AddItem("Dial Number", PHONE_ACTION_VALUES.DIAL_NUMBER, IIf(phone_action = PHONE_ACTION_VALUES.DIAL_NUMBER, True, False))
                stb.Append(sIfCmd.Build)

                Select Case phone_action
                    Case PHONE_ACTION_VALUES.SET_RINGS_TO_ANSWER
                        txtPhoneringcount = New clsJQuery.jqTextBox("phoneringcount" & sUnique, "text", phone_ring_count, "Events", 10, True)
                        stb.Append("Rings:" & txtPhoneringcount.Build)
                    Case PHONE_ACTION_VALUES.SET_DEFAULT_GREETING
                        txtGreeting = New clsJQuery.jqTextBox("phonegreeting" & sUnique, "text", phone_greeting, "Events", 10, True)
                        stb.Append("Greeting:" & txtGreeting.Build)
                    Case PHONE_ACTION_VALUES.RING_INTERNAL_PHONES
                        txtPhoneRingOnTime = New clsJQuery.jqTextBox("phoneringontime" & sUnique, "text", phone_ring_on_time, "Events", 10, True)
                        stb.Append("Ring On Time:" & txtPhoneRingOnTime.Build)
                        txtPhoneRingOffTime = New clsJQuery.jqTextBox("phoneringofftime" & sUnique, "text", phone_ring_off_time, "Events", 10, True)
                        stb.Append("Ring Off Time:" & txtPhoneRingOffTime.Build)
                        txtPhoneRingTimeout = New clsJQuery.jqTextBox("phoneringtimeout" & sUnique, "text", phone_ring_timeout, "Events", 10, True)
                        stb.Append("Timeout (secs):" & txtPhoneRingTimeout.Build)
                        txtPhoneRingSpeak = New clsJQuery.jqTextBox("phoneringspeak" & sUnique, "text", phone_ring_speak, "Events", 50, True)
                        stb.Append("Speak:" & txtPhoneRingSpeak.Build)
                    Case PHONE_ACTION_VALUES.DIAL_NUMBER
                        txtPhoneDialNumber = New clsJQuery.jqTextBox("phonedialnumber" & sUnique, "text", phone_dial_number, "Events", 10, True)
                        stb.Append("Number:" & txtPhoneDialNumber.Build)
                        txtPhoneDialSpeak = New clsJQuery.jqTextBox("phonedialspeak" & sUnique, "text", phone_dial_speak, "Events", 50, True)
                        stb.Append("Speak:" & txtPhoneDialSpeak.Build)
                End Select


            Catch ex As Exception
                ' On failure the error is logged and also returned inside the HTML, so the page
                ' shows it in place of the controls.
                WriteMon("Error", "Exception in (Action Name)/Build UI: " & ex.Message)
                stb.Append("Exception in (Action Name)/Build UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function
        ''' <summary>
        ''' Applies posted form values to the phone_* fields. It returns an empty string on success,
        ''' or on empty input, and returns the error text only if an exception escapes.
        ''' </summary>
        Friend Function ProcessPostUI(ByVal Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
            Dim stb As New StringBuilder
            If StringIsNullOrEmpty(Data) Then Return ""
            Dim collection As Specialized.NameValueCollection
            Dim pKey As String, pVal As String
            Dim objVar As eventsPageBuilder.EventWebControlInfo
            Try

                collection = ParseQueryString(Data)
                ' ParseQueryString URL-decodes the data; if nothing parses, no field is changed.
                If collection Is Nothing OrElse collection.Count <= 0 Then Return ""
                For pCtr As Integer = 0 To collection.Count - 1
                    pKey = collection.GetKey(pCtr)
                    pVal = collection.Item(pKey).Trim
                    ' The "id" key and blank keys carry no setting, so the empty branch skips
                    ' them.
                    If StringIsNullOrEmpty(pKey) OrElse pKey.Trim = "id" Then
                    Else
                        ' The key is decoded into a base control name plus the owning trigger or
                        ' action ID, so values meant for other actions on the same page are
                        ' ignored.
                        objVar = eventsPageBuilder.Util_Get_Control_Info(pKey.Trim)
                        If objVar.Decoded AndAlso objVar.TriggerORActionID = ActionID Then
                            Select Case objVar.Name_or_ID
                                Case "phoneringcount"
                                    ' A value that does not convert to an integer is silently
                                    ' dropped, leaving the previous count in place; the same
                                    ' applies to the other numeric fields below.
                                    Try
                                        phone_ring_count = Convert.ToInt32(pVal)
                                    Catch ex As Exception
                                    End Try
                                Case "phonegreeting"
                                    phone_greeting = pVal
                                Case "controlphone"
                                    Try
                                        ' The posted number is stored directly into the enum
                                        ' field; a number with no matching member is still
                                        ' accepted.
                                        phone_action = Convert.ToInt32(pVal)
                                    Catch ex As Exception
                                    End Try
                                Case "phonedialnumber"
                                    phone_dial_number = pVal
                                Case "phonedialspeak"
                                    phone_dial_speak = pVal
                                Case "phoneringontime"
                                    Try
                                        phone_ring_on_time = Convert.ToInt32(pVal)
                                    Catch ex As Exception
                                    End Try
                                Case "phoneringofftime"
                                    Try
                                        phone_ring_off_time = Convert.ToInt32(pVal)
                                    Catch ex As Exception
                                    End Try
                                Case "phoneringtimeout"
                                    Try
                                        phone_ring_timeout = Convert.ToInt32(pVal)
                                    Catch ex As Exception
                                    End Try
                                Case "phoneringspeak"
                                    phone_ring_speak = pVal
                            End Select
                        End If

                    End If

                Next
            Catch ex As Exception
                WriteMon("Error", "Exception in (Action Name)/Process Post UI: " & ex.Message)
                stb.Append("Exception in (Action Name)/Process Post UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function
        ''' <summary>
        ''' Serves both FormatUI and FormatUIBS and always returns an empty string.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI, EvAct_BASE.FormatUIBS
            Dim stb As New StringBuilder
            Return stb.ToString
        End Function
#End Region


        ''' <summary>
        ''' Runs the configured phone operation for this action. It returns False if the owning
        ''' event or gPhoneApp is missing, or if an exception occurs. It returns True once the
        ''' action has run or been rescheduled, and also for NO_ACTION, which matches no case.
        ''' </summary>
        Function Handle(ByRef Voice_Command As String, ByVal Phone_Line As Integer) As Boolean
            Dim edev As EventClass = Nothing
            Dim entry As EvACT_PHONE = Nothing
            Dim delayedDateTime As Date
            Dim dtid As EvTrig_TIME
            Dim myevent As EventClass = Nothing
            Try
                ' A failed lookup is treated the same as a missing event.
                myevent = EventManager.GetEvent(Me.evRef)
            Catch
                myevent = Nothing
            End Try
            If myevent Is Nothing Then Return False

            If (gPhoneApp Is Nothing) Then
                Return False
            End If


            Try
                ' Maps the configured line number to the index into gModems used by every branch
                ' below.
                Dim x As Integer = gPhoneApp.LineIndex(Me.phone_line_number)
                Dim i As Integer
                Select Case Me.phone_action



                    Case PHONE_ACTION_VALUES.SET_RINGS_TO_ANSWER
                        gPhoneApp.gModems(x).gNumRings = phone_ring_count
                    Case PHONE_ACTION_VALUES.SET_DEFAULT_GREETING
                        gPhoneApp.gModems(x).gExtTTSPrompt = phone_greeting
                    Case PHONE_ACTION_VALUES.DIAL_NUMBER
                        ' Dials only when the line is not connected and the handset is on hook;
                        ' otherwise the Else branch defers the call.
                        If Not gPhoneApp.gModems(x).gLineStatus = hspLine.line_status_values.LINE_CONNECTED And gPhoneApp.gModems(x).gHandsetOffHook = False Then

                            gPhoneApp.gModems(x).DialNumber(Me.phone_dial_number, False, False)
                            ' Both settings come back as text and are converted by assignment; the
                            ' defaults are 4 repeats and a 12-second wait after dialing.
                            Dim rptCount As Integer = GetConfigSetting("HomeSeer", "Settings", "dial_speak_repeat", "4")
                            Dim waitTime As Double = GetConfigSetting("HomeSeer", "Settings", "dial_wait", "12")
                            wait(waitTime)
                            ' The loop bound is inclusive, so the message is spoken up to rptCount
                            ' + 1 times, which is 5 with the default. The loop stops early once
                            ' the far end drops the line.
                            For i = 0 To rptCount
                                If gPhoneApp.gModems(x).gLineStatus = hspLine.line_status_values.LINE_NOT_CONNECTED Then
                                    Exit For
                                End If
                                gPhoneApp.gModems(x).Speak(Me.phone_dial_speak)
                                gPhoneApp.gModems(x).SpeakWait()
                                ' The pause between repeats is in addition to SpeakWait.
                                wait(4)
                            Next
                            ' HangUp is followed by ForceDisconnect so the modem's line state is
                            ' reset even if the hang-up alone leaves it connected.
                            gPhoneApp.gModems(x).gdriver.HangUp()
                            gPhoneApp.gModems(x).ForceDisconnect(blog:=False)
                        Else
                            WriteMon("Event", "Unable to dial call, line is busy or handset off hook, scheduling for later")

                            'make a new event
                            edev = New EventClass()
                            ' The copy gets a fresh event reference, and only the fields
                            ' DIAL_NUMBER needs are copied; the other phone_* fields keep their
                            ' defaults.
                            edev.evRef = EventManager.GenEvRef()
                            entry = New EvACT_PHONE
                            entry.phone_action = phone_action
                            entry.phone_line_number = phone_line_number
                            entry.phone_dial_speak = phone_dial_speak
                            entry.phone_dial_number = phone_dial_number

                            If edev.Actions Is Nothing Then
                                edev.Actions = New clsActionsInEvent(edev.evRef)
                            End If

                            ' The copied action must point at the new event, and as the only
                            ' action it takes order 0.
                            entry.evRef = edev.evRef
                            entry.Action_Order = 0
                            edev.Actions.Add(entry)

                            'set trigger to be now + 60 sec
                            dtid = New EvTrig_TIME
                            ' A one-off time trigger set 60 seconds from now re-runs the copied
                            ' action, which checks the line again and may defer again.
                            delayedDateTime = DateAdd("s", 60, Now)
                            dtid.TriggerSubType = TRIGGER_TIME_Types.tt_Time
                            dtid.ev_time = delayedDateTime
                            If dtid.TriggerConfigured Then
                            End If

                            edev.Misc_Set(evMISC.DEL_AFTER_TRIG)
                            edev.Misc_Set(evMISC.DELAYED_ACTION)
                            ' The "Delayed Actions" group is created on first use so that
                            ' GetEvGroup on the next line returns a group.
                            If EventManager.GetEvGroup("Delayed Actions") Is Nothing Then EventManager.AddGroup(New EventGroup With {.Group = "Delayed Actions"})
                            edev.SetEvGroup = EventManager.GetEvGroup("Delayed Actions").Ref
                            ' Any "(Delayed Action)" text is removed before the suffix is
                            ' appended, so repeated deferrals do not stack suffixes; e.g. "Alarm"
                            ' becomes "Alarm (Delayed Action)", then is made unique.
                            edev.Name = EventManager.MakeNameUnique(Replace(myevent.Name, "(Delayed Action)", "") & " (Delayed Action)")
                            edev.Triggers.Add(dtid, 0)

                            'save event
                            EventManager.AddEvent(edev)


                        End If

                    Case PHONE_ACTION_VALUES.RING_INTERNAL_PHONES
                        ' Same busy check as dialing; rings the internal phones only on an idle
                        ' line with the handset down.
                        If Not gPhoneApp.gModems(x).gLineStatus = hspLine.line_status_values.LINE_CONNECTED And gPhoneApp.gModems(x).gHandsetOffHook = False Then
                            WriteMon("Event", "Dialing internal phones...")
                            ' The ring on and off times are sent to the device before the ringing
                            ' commands that follow.
                            gPhoneApp.gModems(x).gdriver.w2c.SendCommand(151, phone_ring_on_time)
                            gPhoneApp.gModems(x).gdriver.w2c.SendCommand(135, phone_ring_off_time)
                            gPhoneApp.gModems(x).gdriver.w2c.SendCommand(10, 0)
                            gPhoneApp.gModems(x).gdriver.w2c.SendCommand(20, 0)
                            ' Start time for phone_ring_timeout, which is measured in whole
                            ' seconds by DateDiff.
                            Dim t As Date = Now
                            ' Each pass alternates two commands with 2-second waits while the
                            ' handset stays down, so a pass takes about 4 seconds. The loop ends
                            ' when the handset is lifted.
                            Do
                                If gPhoneApp.gModems(x).gHandsetOffHook = False Then
                                    wait(2)
                                End If
                                gPhoneApp.gModems(x).gdriver.w2c.SendCommand(4, 0)
                                If gPhoneApp.gModems(x).gHandsetOffHook = False Then
                                    wait(2)
                                End If
                                gPhoneApp.gModems(x).gdriver.w2c.SendCommand(20, 0)
                                ' With a timeout of 30, the loop gives up on the first check after
                                ' more than 30 seconds have passed. It then jumps to ResetLine,
                                ' skipping the answer and the spoken message.
                                If DateDiff("s", t, Now) > phone_ring_timeout Then
                                    gPhoneApp.gModems(x).gdriver.w2c.SendCommand(4, 0)
                                    GoTo ResetLine
                                End If

                            Loop While gPhoneApp.gModems(x).gHandsetOffHook = False
                            gPhoneApp.gModems(x).gdriver.w2c.SendCommand(4, 0)
                            gPhoneApp.gModems(x).gdriver.w2c.SendCommand(10, 0)
                            ' Reached only after the handset is lifted; the line is answered
                            ' locally and given a second to settle before the message is spoken.
                            gPhoneApp.gModems(x).AnswerLocal()
                            System.Threading.Thread.Sleep(1000)
                            gPhoneApp.gModems(x).Speak(Me.phone_ring_speak)
                            gPhoneApp.gModems(x).SpeakWait()
' Both the answered path and the timed-out path end here, so the line is always reset after
' ringing.
ResetLine:
                            gPhoneApp.gModems(x).LineReset()
                        Else
                            WriteMon("Event", "Unable to dial call, line is busy or handset is off hook, scheduling for later")

                            'make a new event
                            edev = New EventClass()
                            edev.evRef = EventManager.GenEvRef()
                            ' The deferred copy carries the ring timings and the message instead
                            ' of the dial fields, so the later run rings in the same way.
                            entry = New EvACT_PHONE
                            entry.phone_action = phone_action
                            entry.phone_line_number = phone_line_number
                            entry.phone_ring_off_time = phone_ring_off_time
                            entry.phone_ring_on_time = phone_ring_on_time
                            entry.phone_ring_timeout = phone_ring_timeout
                            entry.phone_ring_speak = phone_ring_speak


                            If edev.Actions Is Nothing Then
                                edev.Actions = New clsActionsInEvent(edev.evRef)
                            End If

                            entry.evRef = edev.evRef
                            entry.Action_Order = 0
                            edev.Actions.Add(entry)

                            'set trigger to be now + 60 sec
                            delayedDateTime = DateAdd("s", 60, Now)
                            dtid = New EvTrig_TIME
                            dtid.TriggerSubType = TRIGGER_TIME_Types.tt_Time
                            dtid.ev_time = delayedDateTime
                            If dtid.TriggerConfigured Then
                            End If

                            edev.Misc_Set(evMISC.DEL_AFTER_TRIG)
                            edev.Misc_Set(evMISC.DELAYED_ACTION)
                            If EventManager.GetEvGroup("Delayed Actions") Is Nothing Then EventManager.AddGroup(New EventGroup With {.Group = "Delayed Actions"})
                            edev.SetEvGroup = EventManager.GetEvGroup("Delayed Actions").Ref
                            edev.Name = EventManager.MakeNameUnique(Replace(myevent.Name, "(Delayed Action)", "") & " (Delayed Action)")
                            edev.Triggers.Add(dtid, 0)

                            'save event
                            EventManager.AddEvent(edev)
                        End If

                End Select
                Return True
            Catch ex As Exception
                ' The event name is looked up by evRef for the log; any failure in the branches
                ' above ends here and returns False.
                WriteMon("Error", "Event '" & EventName(Me.evRef) & "' failed to execute phone action, phone may not be configured: " & ex.Message)
                Return False
            End Try

        End Function
    End Class


End Namespace
