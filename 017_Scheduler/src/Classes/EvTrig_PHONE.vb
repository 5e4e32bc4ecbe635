Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service
Imports HSCF
Imports System.Data.SQLite
Imports System.Data.Odbc
Imports System.Web
Imports System.Text

Namespace Classes

    ''' <summary>
    ''' Telephone trigger or condition. Subtypes 1 to 12 each map to one hspLine event. phone_line
    ''' holds a line number, or -9 for any line.
    ''' </summary>
    <Serializable()> Friend Class EvTrig_PHONE
        Implements EvTrig_BASE

#Region "Local Variable Declarations"
        Private mvarMessage As String = ""
        Private mvarTriggerSubType As Integer
        Private mvarRef As Integer
        Private mvarCondition As Boolean
        Private mvarTrigMISC As UInteger

        Private mvarTriggerGroupID As Short
        ''' <summary>
        ''' Stays -1 until TriggerSubType is set. The IsDefined checks in TriggerConfigured and
        ''' BuildUI reject it unless hspLine.event_values defines -1.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty>
        Friend phone_event As hspLine.event_values = -1
        <Newtonsoft.Json.JsonProperty>
        Friend dtmf As String = ""
        <Newtonsoft.Json.JsonProperty>
        Friend dialed_number As String = ""
        ''' <summary>
        ''' -1 and -2 are the placeholder values from the line drop list, and -9 is "Any Line".
        ''' TriggerConfigured accepts only -9 or values of 1 and up.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty>
        Private phone_line As Int32

#End Region


#Region "Interface Implementation"
        Public Property UIMessage() As String Implements EvTrig_BASE.UIMessage
            'Any resulting messages to notify back to UI.  Usually blank.
            Get
                If mvarMessage Is Nothing Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then
                    mvarMessage = ""
                Else
                    mvarMessage = value
                End If
            End Set
        End Property

#Region "Conditions"

        Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            'Are there any conditions for this event to be eligible to execute?
            Get
                Return True
            End Get

        End Property
#End Region

        Public ReadOnly Property HasTriggers() As Boolean Implements EvTrig_BASE.HasTriggers
            'Does this event have any triggers?
            Get
                Return True
            End Get

        End Property

        Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                'The sub-trigger being used
                Return mvarTriggerSubType
            End Get
            Set(ByVal Value As Integer)
                mvarTriggerSubType = Value
                ' This order must match SubTriggerName, FormatUI and SubTriggerCount. A value
                ' outside 1 to 12 leaves phone_event unchanged.
                Select Case Value
                    Case 1
                        phone_event = hspLine.event_values.EV_FIRST_RING_EXTERNAL
                    Case 2
                        phone_event = hspLine.event_values.EV_EACH_RING_EXTERNAL
                    Case 3
                        phone_event = hspLine.event_values.EV_CID_AVAILABLE
                    Case 4
                        phone_event = hspLine.event_values.EV_ON_CONNECTION_EXTERNAL
                    Case 5
                        phone_event = hspLine.event_values.EV_ON_CONNECTION_INTERNAL
                    Case 6
                        phone_event = hspLine.event_values.EV_ON_ANY_MESSAGE_LEFT
                    Case 7
                        phone_event = hspLine.event_values.EV_ON_ANY_MESSAGES_READ
                    Case 8
                        phone_event = hspLine.event_values.EV_OFF_HOOK
                    Case 9
                        phone_event = hspLine.event_values.EV_ON_HOOK
                    Case 10
                        phone_event = hspLine.event_values.EV_ON_CALL_END
                    Case 11
                        phone_event = hspLine.event_values.EV_DTMF_DETECTED
                    Case 12
                        phone_event = hspLine.event_values.EV_DIALED_NUMBER

                End Select
            End Set
        End Property
        Public ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                ' Must equal the highest subtype handled in TriggerSubType, SubTriggerName and
                ' FormatUI, and the 1 to 12 range checks.
                Return 12

            End Get
        End Property
        Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return SubTriggerName(-1)
            End Get
        End Property
        Public ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                Dim i As Integer
                ' A negative argument means the current subtype, which is what the parameterless
                ' SubTriggerName passes.
                If iSubTrig < 0 Then
                    i = mvarTriggerSubType
                Else
                    i = iSubTrig
                End If
                Select Case i
                    Case 1
                        ' Subtypes 1, 2, 7, 10 and 11 give no name when used as a condition, so
                        ' they are not offered as conditions.
                        If mvarCondition = True Then
                            Return ""
                        Else
                            Return "On the first ring of the phone"
                        End If
                    Case 2
                        If mvarCondition = True Then
                            Return ""
                        Else
                            Return "On each ring of the phone"
                        End If
                    Case 3
                        Return "When Caller ID information is available"
                    Case 4
                        Return "When the phone is answered by a person"
                    Case 5
                        Return "When the phone is answered by HomeSeer"
                    Case 6
                        Return "When a voicemail message has been left"
                    Case 7
                        If mvarCondition = True Then
                            Return ""
                        Else
                            Return "When a voicemail message has been listened to"
                        End If
                    Case 8
                        Return "When the phone handset is lifted"
                    Case 9
                        Return "When the phone handset is hung up"
                    Case 10
                        If mvarCondition = True Then
                            Return ""
                        Else
                            Return "When a phone call ends"
                        End If
                    Case 11
                        If mvarCondition = True Then
                            Return ""
                        Else
                            Return "When digits entered on a telephone match"
                        End If
                    Case 12
                        Return "When the dialed telephone number is"

                    Case Else
                        Return ""
                End Select
            End Get
        End Property
        Public ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                'Important!

                Dim validated As Boolean = True

                'This function must return TRUE if the user has made the minimum necessary changes; otherwise the trigger is flagged as still unconfigured.


                If mvarTriggerSubType < 1 Or mvarTriggerSubType > 12 Then validated = False

                ' Catches the -1 default left when no subtype has been chosen.
                If System.Enum.IsDefined(GetType(hspLine.event_values), phone_event) = False Then validated = False

                ' Rejects 0 and the -1 and -2 placeholders, but lets -9 (Any Line) through.
                If phone_line < 1 And phone_line <> -9 Then validated = False

                ' DTMF and dialed-number events also need their text filled in, or the trigger
                ' stays unconfigured.
                Select Case phone_event
                    Case hspLine.event_values.EV_DTMF_DETECTED

                        If Global_Utils.StringIsNullOrEmpty(dtmf) = True Then validated = False

                    Case hspLine.event_values.EV_DIALED_NUMBER

                        If Global_Utils.StringIsNullOrEmpty(dialed_number) = True Then validated = False

                End Select

                ' Reading this property also sets or clears the TRIGGER_CONFIGURED bit in
                ' iTrigMisc, so it changes state.
                If validated = True Then
                    Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If


                Return validated
            End Get

        End Property

        Public ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
            Get
                Return "A Telephone Event Occurs"
            End Get
        End Property

        Public Property TriggerGroupID() As Short Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(ByVal Value As Short)
                mvarTriggerGroupID = Value
            End Set
        End Property

        Public Property evRef() As Integer Implements EvTrig_BASE.evRef
            Get
                Return mvarRef
            End Get
            Set(ByVal Value As Integer)
                mvarRef = Value
            End Set
        End Property
        Public ReadOnly Property TriggerType() As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_PHONE
            End Get
        End Property
        Public Property iTrigMisc() As UInteger Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(ByVal Value As UInteger)
                mvarTrigMISC = Value
            End Set
        End Property
        Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            ' Any nonzero result counts as True, so one matching bit of a multi-bit mask is
            ' enough.
            If (mvarTrigMISC And CheckMisc) Then Return True
            Return False
        End Function
        Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            mvarTrigMISC = (mvarTrigMISC Or Misc)
        End Sub
        Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            mvarTrigMISC = (mvarTrigMISC And Not Misc)
        End Sub


        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI
            'Returns the html or javascript to render the trigger/condition
            Dim sb As New StringBuilder
            Try
                ' No controls are drawn until the subtype and event are valid.
                If System.Enum.IsDefined(GetType(hspLine.event_values), phone_event) = False Then Return ""
                If mvarTriggerSubType < 1 Or mvarTriggerSubType > 12 Then Return ""

                ' These subtypes have no condition form, so they draw nothing when used as a
                ' condition.
                Select Case mvarTriggerSubType
                    Case 1, 2, 10, 11
                        If mvarCondition = True Then Return ""
                End Select

                ' The control name prefixes "PhoneSelect", "DTMF" and "DialedNumber" must match
                ' the Case labels in ProcessPostUI, or posted values are ignored.
                sb.Append("Line:" & PHONE_UI_SelectPhoneLine(sUnique).Build)

                Select Case phone_event


                    Case hspLine.event_values.EV_DTMF_DETECTED
                        Dim add_txt As String = "DTMF" & sUnique
                        Dim tempTb As New clsJQuery.jqTextBox(add_txt, "text", dtmf, "Events", 6, True)
                        sb.Append(" DTMF:")
                        sb.Append(tempTb.Build)

                    Case hspLine.event_values.EV_DIALED_NUMBER
                        Dim add_txt As String = "DialedNumber" & sUnique
                        Dim tempTb As New clsJQuery.jqTextBox(add_txt, "text", dialed_number, "Events", 10, True)
                        sb.Append(" Number:")
                        sb.Append(tempTb.Build)

                End Select
            Catch ex As Exception
                sb.Append("Exception building phone trigger UI: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

        Private Function PHONE_UI_SelectPhoneLine(ByVal sUnique As String) As clsJQuery.jqDropList
            'Returns a jquery droplist of available phone lines
            Dim sControlName As String = "PhoneSelect" & sUnique
            Dim LineDrop As New clsJQuery.jqDropList(sControlName, "Events", True)
            Dim bNoPhoneLines As Boolean = False
            ' A blank unique id or no modems gives a single "-1" item. Posting it sets phone_line
            ' to -1, which TriggerConfigured rejects.
            If String.IsNullOrEmpty(sUnique) Then
                bNoPhoneLines = True
            ElseIf String.IsNullOrEmpty(sUnique.Trim) Then
                bNoPhoneLines = True
            ElseIf gPhoneApp Is Nothing Then
                bNoPhoneLines = True
            ElseIf gPhoneApp.gAvailableModems Is Nothing Then
                bNoPhoneLines = True
            ElseIf gPhoneApp.gAvailableModems.Count < 1 Then
                bNoPhoneLines = True
            End If
            If bNoPhoneLines = True Then
                LineDrop.AddItem("(No Phone Hardware or Lines are Available)", "-1", True)
                Return LineDrop
            End If

            Dim sbPhoneModemsByLine As New StringBuilder
            Dim iLineNum As Integer
            Dim LineRef As hspLine = Nothing

            ' The "-2" placeholder is shown selected while phone_line is negative.
            LineDrop.AddItem("(Select Phone Line)", "-2", IIf(phone_line >= 0, False, True))
            LineDrop.AddItem("Any Line", "-9", IIf(phone_line = -9, True, False))
            For A As Integer = 0 To gPhoneApp.gAvailableModems.Count - 1

                ' Modems with no line number, or with no line reference, are left out. Each item's
                ' value is the line number as text, which ProcessPostUI reads back.
                iLineNum = gPhoneApp.GetLineNumber(gPhoneApp.gAvailableModems(A))
                If iLineNum > -1 Then
                    LineRef = gPhoneApp.GetLineRef(iLineNum)
                    If LineRef IsNot Nothing Then
                        LineDrop.AddItem(gPhoneApp.gAvailableModems(A) & " on line: " & LineRef.gLineName, iLineNum.ToString, IIf(iLineNum = phone_line, True, False))
                    End If
                End If
            Next
            Return LineDrop

        End Function

        Friend Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
            'Data is the Post data from the web page, and is in the same query string format
            'as the GET.
            'Examine this post data, and extract any details you need from it to save with the trigger
            'It is not necessary to save the data either read from post or read from the trigger into the exact type of variable you need at this point.
            'You can choose to save the data and then parse it later if desired.  If you do elect to parse it you must take steps to
            'verify that the data makes sense
            'We must also check that the various input values on the UI are in range.  Return an empty string if all is well
            'Or an error notice if a value is not in range.  Note that that error notice does not currently go anywhere and will not be seen by the user
            'but still must be returned empty string if no error
            'If triggerid = info.triggernumber then this data is for this trigger.

            Dim sError As New StringBuilder
            Dim nvcFormElements As System.Collections.Specialized.NameValueCollection
            ' An empty post changes nothing and reports no error.
            If StringIsNullOrEmpty(Data) Then Return ""
            ' Exceptions during parsing are swallowed, and any values already applied before the
            ' failure stay set.
            Try
                nvcFormElements = HttpUtility.ParseQueryString(Data)
                If nvcFormElements IsNot Nothing AndAlso nvcFormElements.Count > 0 Then

                    Dim Key As String
                    Dim Val As String
                    Dim Parse As eventsPageBuilder.EventWebControlInfo

                    For A As Integer = 0 To nvcFormElements.Count - 1
                        Key = nvcFormElements.GetKey(A)
                        Val = nvcFormElements.Item(Key).Trim

                        If StringIsNullOrEmpty(Key) Then Continue For
                        ' The "id" key carries no trigger setting.
                        If Key.Trim = "id" Then Continue For

                        'Now we finally have a valid Key and Val.  Parse the key. 
                        'Note that this is the Name you set on the UI when creating the controls.
                        Parse = eventsPageBuilder.Util_Get_Control_Info(Key.Trim)

                        ' Only keys for this trigger group and this trigger id are applied. Others
                        ' on the same page belong to other triggers.
                        If Parse.Decoded = True AndAlso Parse.EventTriggerGroupID = mvarTriggerGroupID And Parse.TriggerORActionID = TriggerID Then

                            'If we made it this far then the data is for this event and trigger.  Save it.
                            Select Case Parse.Name_or_ID


                                Case "PhoneSelect"

                                    Dim LastLine As Int32 = phone_line
                                    Try
                                        ' Conversion.Val reads the leading number: "-9" gives -9,
                                        ' "3" gives 3, and "abc" gives 0, which TriggerConfigured
                                        ' then rejects. If the conversion throws, the previous
                                        ' line is kept.
                                        phone_line = Convert.ToInt32(Conversion.Val(Val.Trim))
                                    Catch ex As Exception
                                        phone_line = LastLine
                                    End Try

                                Case "DialedNumber"

                                    dialed_number = Val.Trim

                                Case "DTMF"

                                    dtmf = Val.Trim

                            End Select
                        End If

                    Next

                End If

            Catch ex As Exception

            End Try

            Return sError.ToString
        End Function

        Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
            Dim sb As New StringBuilder

            Try
                Dim lRef As hspLine = Nothing
                Dim sLineName As String

                ' A failed lookup is not fatal. The description falls back to the line number.
                Try
                    lRef = gPhoneApp.GetLineRef(phone_line)
                Catch ex As Exception
                    lRef = Nothing
                End Try

                sLineName = phone_line.ToString
                If phone_line = -9 Then sLineName = "(Any Line)"
                If lRef IsNot Nothing Then sLineName = lRef.gLineName & " (" & lRef.gLineNumber.ToString & ")"
                Select Case mvarTriggerSubType
                    Case 1
                        sb.Append("On the first ring of the phone on line " & sLineName)
                    Case 2
                        sb.Append("On each ring of the phone on line " & sLineName)
                    Case 3
                        sb.Append("When Caller ID information is available on line " & sLineName)
                    Case 4
                        sb.Append("When the phone is answered by a person on line " & sLineName)
                    Case 5
                        sb.Append("When the phone is answered by HomeSeer on line " & sLineName)
                    Case 6
                        sb.Append("When a voicemail message has been left on line " & sLineName)
                    Case 7
                        sb.Append("When a voicemail message has been listened to from line " & sLineName)
                    Case 8
                        sb.Append("When the phone handset is lifted on line " & sLineName)
                    Case 9
                        sb.Append("When the phone handset on line " & sLineName & " is hung up.")
                    Case 10
                        sb.Append("When a phone call ends on line " & sLineName)
                    Case 11
                        sb.Append("When the digits " & dtmf & " are entered on a telephone connected to line " & sLineName)
                    Case 12
                        sb.Append("When the dialed telephone on line " & sLineName & " is " & dialed_number)
                    ' An unknown subtype describes nothing rather than returning an exception
                    ' text.
                    Case Else
                        Return ""
                End Select
            Catch ex As Exception
                sb.Append("Exception in FormatUI for the phone trigger: " & ex.Message)
            End Try

            Return sb.ToString
        End Function

#End Region


#Region "Conditional Implementation"

        Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
            Get
                Return mvarCondition
            End Get
            Set(ByVal Value As Boolean)
                mvarCondition = Value
            End Set
        End Property

#Region "Trigger Check"
        ''' <summary>
        ''' Two paths are used. Non-DTMF triggers, when not a condition, compare the event and line
        ''' directly. DTMF triggers and all conditions read the live state of the configured line in
        ''' gModems instead.
        ''' </summary>
        Public Function EventCheck_From_hspLine(ByVal MatchingLineIdentifier As Int32,
                                    ByVal evType As hspLine.event_values,
                                    ByVal evDTMF_Or_DialedNumber As String) As Boolean
            'We are passed the line identifier, the event number of the phone api
            'and the dtmf digits or dialed number (if any).
            'Returns True when the event matches this trigger.


            If Me.phone_event <> hspLine.event_values.EV_DTMF_DETECTED AndAlso Me.mvarCondition = False Then
                'We get here when a dialed number is entered or 
                'any other phone event occurs.   
                'DTMF entries do not come here.
                If Me.phone_event = evType _
                    And (Me.phone_line = MatchingLineIdentifier Or
                         Me.phone_line = -9 Or
                         MatchingLineIdentifier = 0) Then

                    'It's both the right event for this trigger, and the right line, so it's True.
                    Return True


                End If

            ElseIf gPhoneApp Is Nothing OrElse
                   gPhoneApp.gModems Is Nothing OrElse
                   gPhoneApp.gModems.Count < 1 Then


                'Just an insurance check.. shouldn't get here with an empty collection
                Return False

            Else


                ' In this path evType is not compared. The configured event decides which line
                ' state is read. Events with no Case below keep scanning and end as False.
                For Each m_Line As hspLine In gPhoneApp.gModems  'each line in the modem collection....
                    If m_Line Is Nothing Then Continue For

                    If m_Line.gLineNumber = Me.phone_line Or Me.phone_line = -9 Then ' do we have a match?


                        'Line matches for sure from here on
                        Select Case Me.phone_event

                            Case hspLine.event_values.EV_DTMF_DETECTED

                                ' Exact, case-sensitive comparison, so "123" does not match
                                ' "1234".
                                If evDTMF_Or_DialedNumber = Me.dtmf Then  '  we have a digit match too?

                                    'Digit matches too condition has to be true because the if condition 
                                    'for this trigger is satisfied at this time..

                                    Return True

                                End If

                            Case hspLine.event_values.EV_CID_AVAILABLE 'trigger 3

                                If m_Line.gCallerIDAvailable Then Return True

                            Case hspLine.event_values.EV_ON_CONNECTION_EXTERNAL  'trigger 4

                                If Not m_Line.gInternalCall Then Return True

                            Case hspLine.event_values.EV_ON_CONNECTION_INTERNAL   'trigger 5

                                If m_Line.gInternalCall Then Return True

                            Case hspLine.event_values.EV_ON_ANY_MESSAGE_LEFT   '6

                                If m_Line.gAnyMessageHasBeenLeft Then Return True

                            Case hspLine.event_values.EV_OFF_HOOK  '8

                                If m_Line.gHandsetOffHook Then Return True

                            Case hspLine.event_values.EV_ON_HOOK  '9

                                ' On-hook is taken as simply not off-hook.
                                If Not m_Line.gHandsetOffHook Then Return True

                            Case hspLine.event_values.EV_DIALED_NUMBER '12

                                If m_Line.gDialiedDTMFCondition Then Return True

                        End Select


                    End If ' line number check


                Next m_Line   'next line in the hspLine collection

                Return False

            End If

        End Function

#End Region

#End Region


    End Class
End Namespace
