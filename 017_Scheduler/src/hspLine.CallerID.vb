' Handles the caller ID for one phone line. HandleCallerID reads the caller ID held in gCIDInfo
' and matches it against the shared address book. Matching runs in stages: exact number on entries
' without wildcards, then on entries with wildcards, then the contact's name-matching field, then
' the default entries for blocked or out-of-area calls. The first stage that succeeds decides the
' popup, the spoken announcement, the Hi-Phone caller ID output, the custom ring and the
' auto-answer ring count, while an unmatched caller gets default handling and may be added as a
' contact. The fields below carry the matched contact, the answer ring count and the ring
' suppression state to the rest of the line class.
Imports Scheduler.Utility_Modem_Modular
Imports Scheduler.Hi_Phone_Modem
Imports Scheduler.Utility_Modem
Imports System.Text.RegularExpressions

Partial Public Class hspLine
    ''' <summary>
    ''' Late-bound line driver. This routine calls RawCommand, StartRinger, Answer and StopMuteRings
    ''' on it, and under On Error Resume Next a call that fails at run time is simply skipped.
    ''' </summary>
    Public gdriver As Object
    Dim gParentPhoneApp As PhoneApp
    ''' <summary>
    ''' Set True whenever a contact's custom ring pattern is started. While it is True, the end of
    ''' HandleCallerID does not call StopMuteRings.
    ''' </summary>
    Dim gRingSupressionInProgress As Boolean
    ''' <summary>
    ''' Set True just before HandleCallerID tells the driver to answer the call.
    ''' </summary>
    Dim gCMExists As Boolean
    ''' <summary>
    ''' Ring count at which the call is auto-answered, where zero means no auto-answer. It comes
    ''' from the matched contact's answer_rings_count, or is 1 from the no-match dump option, and is
    ''' compared with gInRings at the end of HandleCallerID.
    ''' </summary>
    Dim gAAInProgress As Integer
    ''' <summary>
    ''' Contact the caller was matched to, or Nothing once the default no-match handling runs.
    ''' </summary>
    Dim gAAcontact As clsContact
    ''' <summary>
    ''' Cleared each time a custom ring pattern is started, alongside setting the in-progress flag.
    ''' </summary>
    Dim gRingSuppressed As Boolean
    ''' <summary>
    ''' Armed when a custom ring starts, with Count set to the contact's RingDelay times 100.
    ''' </summary>
    Dim RingSuppressionDelay As DelayCounter

#Region "XPhone Caller ID Handling"
    Public Sub HandleCallerID()
        Dim i As Integer = 0
        Dim Matched As Boolean = False
        Dim entEnum As Collections.IEnumerator
        Dim tmp As String = ""
        Dim adbContact As clsContact = Nothing
        Dim formattedCIDNum As String = ""
        Dim ComparableContactName As String = ""
        Dim CIDNum As String = ""
        Dim CIDName As String = ""
        Dim tmpl As String = ""
        Dim tmpr As String = ""

        ' A failing statement is skipped and the next one runs, so an error in one stage does not
        ' stop the later stages. The Hi-Phone block below reads Err explicitly to log its own
        ' failures.
        On Error Resume Next

        ' The handled flag is set before any matching, so once this routine has started for a
        ' caller ID record, later calls return at once until something else clears the flag.
        If gCIDInfo.handled = True Then
            Exit Sub
        Else
            If gCIDInfo.Name <> "" Then
                ' The name is cleaned up before any comparison, so all later matching, popups and
                ' announcements use the fixed form.
                gCIDInfo.Name = FixCIDName(gCIDInfo.Name)
            End If
            gCIDInfo.handled = True
            Matched = False

            'First, check for a match on the CIDNum in the address book
            If (gCIDInfo.flags And cid_flags_values.LINECALLPARTYID_ADDRESS) Then
                formattedCIDNum = CleanNum(gCIDInfo.Number, False, False)
                If gDetailedLogging = True Then
                    WriteMon("HSPhone", "Searching for a match on CID. CID Num is: " & formattedCIDNum, "", 0, "", 0, True)
                End If
                ' i selects the pass: 1 checks only entries without wildcards and 2 only entries
                ' with wildcards, so an exact entry always wins over a pattern entry for the same
                ' number.
                i = 1
            Else
                GoTo SkipABSearch
            End If

' Each pass enumerates the address book from the start, and the first entry with a matching phone
' field ends the pass.
SearchAgain:
            entEnum = PhoneApp.AddressBook.GetEnumerator
            Do While entEnum.MoveNext

                adbContact = entEnum.Current
                If i = 1 Then
                    If HasWildCard(adbContact) = True Then
                        Continue Do
                    End If
                End If

                If i = 2 Then
                    If HasWildCard(adbContact) = False Then
                        Continue Do
                    End If
                End If

                ' All eight phone fields are tried. The non-empty check keeps a number that cleans
                ' down to nothing from counting as a match, whatever ComparePhoneNumber returns
                ' for it.
                If (ComparePhoneNumber(formattedCIDNum, adbContact.home_phone) _
                   Or ComparePhoneNumber(formattedCIDNum, adbContact.home_phone_2) _
                   Or ComparePhoneNumber(formattedCIDNum, adbContact.cell_phone) _
                   Or ComparePhoneNumber(formattedCIDNum, adbContact.cell_phone_2) _
                   Or ComparePhoneNumber(formattedCIDNum, adbContact.fax_home) _
                   Or ComparePhoneNumber(formattedCIDNum, adbContact.fax_work) _
                   Or ComparePhoneNumber(formattedCIDNum, adbContact.business_phone) _
                   Or ComparePhoneNumber(formattedCIDNum, adbContact.business_phone_2)) _
                   And (formattedCIDNum <> "") Then

                    'found a match
                    gCIDInfo.adbLast = adbContact.Last
                    gCIDInfo.adbFirst = adbContact.First
                    gCIDInfo.adbCompany = adbContact.company_name
                    ' The parent application receives both the raw caller ID values and the
                    ' matched contact's names.
                    gParentPhoneApp.call_info(gCIDInfo.Number, gCIDInfo.Name, gLineNumber, adbContact.Last, adbContact.First, adbContact.company_name)
                    ' A caller ID name of "O" in either case, or an empty one, is replaced with
                    ' the contact's trimmed names. For example, First " Ann " and Last "Lee" give
                    ' "Ann Lee", and the company is used when both names are blank.
                    If gCIDInfo.Name.ToUpper = "O" Or gCIDInfo.Name = "" Then
                        If Len(adbContact.First.Trim & adbContact.Last.Trim) > 0 Then
                            gCIDInfo.Name = adbContact.First.Trim & " " & adbContact.Last.Trim
                        Else
                            gCIDInfo.Name = adbContact.company_name.Trim
                        End If
                    End If


                    'keep track of the last time this caller has called
                    adbContact.LastCalled = Now

                    ' Value 16 in cidflags enables the popup. Its name part is the company alone,
                    ' the person alone, or "First Last - Company" when both are present.
                    If (adbContact.cidflags And 16) Then

                        If adbContact.First.Trim.Length + adbContact.Last.Trim.Length = 0 Then
                            tmpr = adbContact.company_name
                        ElseIf adbContact.company_name.Trim.Length = 0 Then
                            tmpr = adbContact.First & " " & adbContact.Last
                        Else
                            tmpr = adbContact.First & " " & adbContact.Last & " - " & adbContact.company_name
                        End If
                        tmpl = FormatPhoneNumber(gCIDInfo.Number)
                        tmp = "Incoming call from:" & vbCrLf & "Name: " & tmpr & ", Number: " & tmpl

                        gParentPhoneApp.popup_message(tmp, gSpeakerApp)
                    Else
                        If gDetailedLogging = True Then
                            WriteMon("HSPhone", "Caller is not set to pop up CID information", "", 0, "", 0, True)
                        End If
                    End If

                    ' For Hi-Phone modems, the driver for this line is found through LineIndex and
                    ' gets the name and formatted number only when enable_cid_name_generation in
                    ' HSPhone.ini is true. The name is built like the announcement below, for
                    ' example "Ann Lee from Acme", or is empty when the contact has no names at
                    ' all.
                    If gModemType = hspenum_modemtypes.HIPHONE Then
                        ' Err is cleared before this block so that the check after it reports only
                        ' errors raised here. It is cleared again afterwards so those errors do
                        ' not carry into later code.
                        Err.Clear()
                        Dim index As Integer = gPhoneApp.LineIndex(gLineNumber)
                        Dim modem As hiphone = gPhoneApp.gModems(index).gdriver
                        With modem
                            Dim cid_formated_num As String = FormatPhoneNumber(gCIDInfo.Number)
                            If hsiface.GetINISetting("HSPhone", "enable_cid_name_generation", "false", "HSPhone.ini") Then
                                If Len(adbContact.First) + Len(adbContact.Last) = 0 Then
                                    If Len(adbContact.company_name) = 0 Then
                                        .w2c.send_cid_info("", cid_formated_num)
                                    Else
                                        .w2c.send_cid_info(adbContact.company_name, cid_formated_num)
                                    End If
                                Else
                                    If Len(adbContact.company_name) = 0 Then
                                        .w2c.send_cid_info(adbContact.First & " " & adbContact.Last, cid_formated_num)
                                    Else
                                        .w2c.send_cid_info(adbContact.First & " " & adbContact.Last & " from " & adbContact.company_name, cid_formated_num)
                                    End If
                                End If
                            End If
                            If Err.Number Then
                                If gDetailedLogging = True Then
                                    WriteMon("HSPhone", "Error sending CID info to local CID devices via Hi-Phone: " & Err.Number.ToString & ", " & Err.Description, "", 0, "", 0, True)
                                End If
                            End If
                            Err.Clear()
                        End With
                    End If

                    ' Value 2 in cidflags enables an announcement. A contact's announce_local_wav
                    ' is passed with False; otherwise the text, built from the name and company or
                    ' falling back to the formatted number, is passed with True.
                    If (adbContact.cidflags And 2) Then
                        If adbContact.announce_local_wav <> "" Then
                            Announce(adbContact.announce_local_wav, False)
                        Else
                            If Len(adbContact.First) + Len(adbContact.Last) = 0 Then
                                If Len(adbContact.company_name) = 0 Then
                                    Announce(FormatPhoneNumber(gCIDInfo.Number), True)
                                Else
                                    Announce(adbContact.company_name, True)
                                End If
                            Else
                                If Len(adbContact.company_name) = 0 Then
                                    Announce(adbContact.First & " " & adbContact.Last, True)
                                Else
                                    Announce(adbContact.First & " " & adbContact.Last & " from " & adbContact.company_name, True)
                                End If
                            End If
                        End If
                    Else
                        If gDetailedLogging = True Then
                            WriteMon("HSPhone", "Caller is not set to announce CID", "", 0, "", 0, True)
                        End If
                    End If

                    If gDetailedLogging = True Then
                        WriteMon("HSPhone", "Found match in address book", "", 0, "", 0, True)
                        WriteMon("HSPhone", "Incoming call. From: " & adbContact.First & " " & adbContact.Last & " " & adbContact.company_name & " " & formattedCIDNum, "", 0, "", 0, True)
                    End If

                    ' Only arms auto-answer here; whether the call is answered now is decided at
                    ' the end of the routine.
                    If adbContact.answer_rings Then
                        If gDetailedLogging = True Then
                            WriteMon("HSPhone", "Will answer this caller in " & adbContact.answer_rings_count.ToString & " rings", "", 0, "", 0, True)
                        End If
                        gAAInProgress = adbContact.answer_rings_count
                    End If

                    If gModemType = hspenum_modemtypes.HIPHONE Then
                        'default caller ID ringback handler
                        If adbContact.EnableRingPattern Then
                            ' With all rings muted, the custom ring is skipped, but the jump still
                            ' records the contact as the match.
                            If gMuteAllRings = 1 Then
                                GoTo SetContact
                            End If
                            If gDetailedLogging = True Then
                                WriteMon("HSPhone", "Enabling custom ring", "", 0, "", 0, True)
                            End If
                            ' Starts the custom ring. The driver gets RawCommand(10, 0) and then
                            ' the contact's on/off times, and the delay counter is armed. Val
                            ' reads the leading number, so a RingDelay of "2" gives 200, and a
                            ' non-numeric value gives 0.
                            gdriver.RawCommand(10, 0)
                            gdriver.StartRinger(adbContact.RingOn, adbContact.RingOff)
                            gRingSuppressed = False
                            gRingSupressionInProgress = True
                            RingSuppressionDelay.Count = Val(adbContact.RingDelay) * 100
                            RingSuppressionDelay.Running = True
                        End If
                    End If

' Both the custom-ring path and the muted path meet here. Exit Do stops the pass, so later entries
' with the same number are never considered.
SetContact:
                    gAAcontact = adbContact
                    Matched = True
                    Exit Do
                End If

            Loop 'end of main loop
            ' The enumerator is disposed after the scan when it supports IDisposable; each scan
            ' below does the same.
            If entEnum Is Nothing = False Then
                If TypeOf entEnum Is IDisposable Then
                    TryCast(entEnum, IDisposable).Dispose()
                End If
            End If
SkipABSearch:
            ' If pass 1 (non-wildcard entries) found nothing, the wildcard pass runs. A jump here
            ' with i at 0 skips both passes.
            If Matched = False Then
                If i = 1 Then
                    i = 2
                    GoTo SearchAgain
                End If
            End If

            'for incoming calls that do *not* have caller ID matching an Address Book entry
            If Matched = False Then
                ' Name-matching stage. The parent is told about the call with blank contact names
                ' first, and then contacts' name-matching fields are compared with the caller's
                ' number and name.
                gParentPhoneApp.call_info(gCIDInfo.Number, gCIDInfo.Name, gLineNumber, "", "", "")
                If (gCIDInfo.Number <> "") Or (gCIDInfo.Name <> "") Then
                    ' Both sides are uppercased with spaces removed, and commas are also removed
                    ' from the contact side. For example, a contact field "Lee, Ann" becomes
                    ' "LEEANN" and matches the caller name "LEE ANN".
                    CIDNum = gCIDInfo.Number
                    CIDNum = UCase(CIDNum)
                    CIDNum = Replace(CIDNum, " ", "")
                    CIDName = gCIDInfo.Name
                    CIDName = UCase(CIDName)
                    CIDName = Replace(CIDName, " ", "")
                    ' An empty caller value is replaced by "*!" so that it cannot equal a contact
                    ' whose name-matching field is blank.
                    If CIDName = "" Then
                        CIDName = "*!"
                    End If
                    If CIDNum = "" Then
                        CIDNum = "*!"
                    End If
                    entEnum = PhoneApp.AddressBook.GetEnumerator
                    Do While entEnum.MoveNext

                        adbContact = entEnum.Current
                        ComparableContactName = UCase(adbContact.cid_name)
                        ComparableContactName = Replace(ComparableContactName, " ", "")
                        ComparableContactName = Replace(ComparableContactName, ",", "")
                        'matching on CID Name
                        If ComparableContactName = CIDNum Or ComparableContactName = CIDName Then
                            gAAcontact = adbContact
                            Matched = True
                            Exit Do
                        End If
                    Loop
                    If entEnum Is Nothing = False Then
                        If TypeOf entEnum Is IDisposable Then
                            TryCast(entEnum, IDisposable).Dispose()
                        End If
                    End If
                End If
                ' A name match jumps straight to MatchFound, past the blocked and out-of-area
                ' search.
                If Matched = True Then
                    If gDetailedLogging = True Then
                        WriteMon("HSPhone", "Found caller ID match in Name Matching field: " & ComparableContactName, "", 0, "", 0, True)
                        WriteMon("HSPhone", "Address book entry is: " & adbContact.First & " " & adbContact.Last, "", 0, "", 0, True)
                    End If
                    GoTo MatchFound
                End If
            End If

            'next, try to match any incoming calls that are either out of area or private
            If Matched = False Then
                ' Reached only while still unmatched, for calls flagged out-of-area or blocked.
                ' This repeats name matching, but the contact field is only uppercased, so a field
                ' holding spaces or commas cannot match here.
                If (gCIDInfo.flags And cid_flags_values.LINECALLPARTYID_OUTOFAREA) Or _
                        (gCIDInfo.flags And cid_flags_values.LINECALLPARTYID_BLOCKED) _
                        Then
                    tmp = ""
                    If gDetailedLogging = True Then
                        WriteMon("HSPhone", "So far, no match, CID says call is out-of-area or private, checking address book entries", "", 0, "", 0, True)
                    End If
                    Matched = False
                    If gCIDInfo.Number <> "" Or gCIDInfo.Name <> "" Then
                        CIDNum = gCIDInfo.Number
                        CIDNum = UCase(CIDNum)
                        CIDNum = Replace(CIDNum, " ", "")
                        CIDName = gCIDInfo.Name
                        CIDName = UCase(CIDName)
                        CIDName = Replace(CIDName, " ", "")
                        If CIDName = "" Then
                            CIDName = "*!"
                        End If
                        If CIDNum = "" Then
                            CIDNum = "*!"
                        End If
                        entEnum = PhoneApp.AddressBook.GetEnumerator
                        Do While entEnum.MoveNext

                            adbContact = entEnum.Current
                            ' Spaces and commas are kept in the contact field, unlike in the
                            ' earlier name stage.
                            ComparableContactName = UCase(adbContact.cid_name)
                            'matching on CID Name
                            If ComparableContactName = CIDNum Or ComparableContactName = CIDName Then
                                gAAcontact = adbContact
                                If gDetailedLogging = True Then
                                    WriteMon("HSPhone", "Found match with entry: " & adbContact.First & " " & adbContact.Last, "", 0, "", 0, True)
                                End If
                                Matched = True
                                Exit Do
                            End If
                        Loop
                        If entEnum Is Nothing = False Then
                            If TypeOf entEnum Is IDisposable Then
                                TryCast(entEnum, IDisposable).Dispose()
                            End If
                        End If
                    End If
                Else
                    ' A call that is neither out-of-area nor blocked skips the default-entry
                    ' lookups and goes straight to unmatched handling.
                    GoTo NotPrivateOrOOACall
                End If
            Else
                ' This branch is taken when the number stage matched. Jumping past MatchFound
                ' avoids repeating the popup, announcement, answer and ring steps that the number
                ' loop already performed.
                GoTo NotPrivateOrOOACall
            End If

' Builds the display name for a match. It uses the name-matching field when first, last and
' company are all empty, the company when only the person names are empty, and otherwise "First
' Last".
MatchFound:
            'Matched incoming number with an address book entry
            If Matched = True Then
                If adbContact.First = "" And adbContact.Last = "" And adbContact.company_name = "" Then
                    tmp = adbContact.cid_name
                Else
                    If Len(adbContact.First) + Len(adbContact.Last) = 0 Then
                        tmp = adbContact.company_name
                    Else
                        tmp = adbContact.First & " " & adbContact.Last
                    End If
                End If
            End If

            If Matched = False Then
                ' For blocked calls, the first entry with value 32 in cidflags acts as a
                ' catch-all, and its First field becomes the display name.
                If gCIDInfo.flags And cid_flags_values.LINECALLPARTYID_BLOCKED Then
                    entEnum = PhoneApp.AddressBook.GetEnumerator
                    Do While entEnum.MoveNext

                        adbContact = entEnum.Current
                        If adbContact.cidflags And 32 Then
                            gAAcontact = adbContact
                            tmp = adbContact.First
                            Matched = True
                            Exit Do
                        End If

                    Loop
                    If entEnum Is Nothing = False Then
                        If TypeOf entEnum Is IDisposable Then
                            TryCast(entEnum, IDisposable).Dispose()
                        End If
                    End If
                End If
            End If

            If Matched = False Then
                ' For out-of-area calls, the first entry with value 64 in cidflags acts as a
                ' catch-all in the same way.
                If gCIDInfo.flags And cid_flags_values.LINECALLPARTYID_OUTOFAREA Then
                    entEnum = PhoneApp.AddressBook.GetEnumerator
                    Do While entEnum.MoveNext

                        adbContact = entEnum.Current
                        If adbContact.cidflags And 64 Then
                            gAAcontact = adbContact
                            tmp = adbContact.First
                            Matched = True
                            If gDetailedLogging = True Then
                                WriteMon("HSPhone", "Found match with entry: " & adbContact.First & " " & adbContact.Last, "", 0, "", 0, True)
                                Exit Do
                            End If
                            Exit Do
                        End If
                    Loop
                    If entEnum Is Nothing = False Then
                        If TypeOf entEnum Is IDisposable Then
                            TryCast(entEnum, IDisposable).Dispose()
                        End If
                    End If
                End If
            End If

            ' Falls back to the caller ID name, or the number when the name is empty. This covers
            ' no match at all, or a catch-all entry with a blank First.
            If tmp = "" Then
                If gCIDInfo.Name = "" Then
                    tmp = gCIDInfo.Number
                Else
                    tmp = gCIDInfo.Name
                End If
            End If

            ' Actions for name and catch-all matches. They repeat the number-match actions but use
            ' the display name, and the popup shows the unformatted number.
            If Matched = True Then
                If (adbContact.cidflags And 16) Then
                    Dim popmsg As String = ""
                    popmsg = "Incoming call from:" & vbCrLf & "Name: " & tmp & ", Number: " & gCIDInfo.Number
                    gParentPhoneApp.popup_message(popmsg, gSpeakerApp)
                Else
                    If gDetailedLogging = True Then
                        WriteMon("HSPhone", "Phonebook entry not set to popup call info", "", 0, "", 0, True)
                    End If
                End If

                If (adbContact.cidflags And 2) Then
                    If adbContact.announce_local_wav <> "" Then
                        Announce(adbContact.announce_local_wav, False)
                    Else
                        Announce(tmp, True)
                    End If
                Else
                    If gDetailedLogging = True Then
                        WriteMon("HSPhone", "Phonebook entry not set to announce caller", "", 0, "", 0, True)
                    End If
                End If


                If adbContact.answer_rings Then
                    If gDetailedLogging = True Then
                        WriteMon("HSPhone", "Setting number of rings to answer to (OOA Match): " & adbContact.answer_rings_count.ToString, "", 0, "", 0, True)
                    End If
                    gAAInProgress = adbContact.answer_rings_count
                End If

                If gModemType = hspenum_modemtypes.HIPHONE Then
                    'default caller ID ringback handler
                    If adbContact.EnableRingPattern Then
                        ' Here either mute flag skips the custom ring. With Matched True, the jump
                        ' target only falls through to the event and the answer check.
                        If gMuteAllRings = 1 Or gMuteRings = 1 Then
                            GoTo NotPrivateOrOOACall
                        End If
                        If gDetailedLogging = True Then
                            WriteMon("HSPhone", "Enabling custom ring", "", 0, "", 0, True)
                        End If
                        gdriver.RawCommand(10, 0)
                        gdriver.StartRinger(adbContact.RingOn, adbContact.RingOff)
                        gRingSuppressed = False
                        gRingSupressionInProgress = True
                        RingSuppressionDelay.Count = Val(adbContact.RingDelay) * 100
                        RingSuppressionDelay.Running = True
                    End If
                End If

            End If

NotPrivateOrOOACall:
            'no match
            If Matched = False Then
                gAAcontact = Nothing
                Dim TestName() As String

                ' A name of exactly two words is shown and spoken with the words swapped. For
                ' example, "LEE ANN" becomes "ANN LEE", while one word or three or more words are
                ' used unchanged.
                TestName = Split(gCIDInfo.Name, " ")

                If gDetailedLogging = True Then
                    WriteMon("HSPhone", "So far, no match, call has CID, but is not private or out-of-area, using default handling", "", 0, "", 0, True)
                End If

                'default call info popup handler
                If gPopupUnknownCaller Then
                    If gCIDInfo.Name = "" Then
                        tmpr = "No Name Information"
                    Else
                        Dim tmp2 As String = ""
                        If UBound(TestName) = 1 Then
                            tmp2 = TestName(1)
                            tmp2 = tmp2 & " " & TestName(0)
                            tmp2 = tmp2.Trim
                        Else
                            tmp2 = gCIDInfo.Name
                        End If
                        tmpr = tmp2
                    End If
                    tmpl = FormatPhoneNumber(gCIDInfo.Number)
                    tmp = "Incoming call from:" & vbCrLf & tmpr & vbCrLf & tmpl
                    gParentPhoneApp.popup_message(tmp, gSpeakerApp)
                Else
                    If gDetailedLogging = True Then
                        WriteMon("HSPhone", "HSP is not set to popup caller info", "", 0, "", 0, True)
                    End If
                End If

                'default caller ID announcement handler
                If gAnnUnknownCaller = 1 Then

                    ' For unknown out-of-area or blocked calls, only the number is spoken.
                    ' Otherwise the name is spoken, unless it is a single character or numeric, in
                    ' which case the speakable form of a number is used.
                    If (gCIDInfo.flags And cid_flags_values.LINECALLPARTYID_OUTOFAREA) Or (gCIDInfo.flags And cid_flags_values.LINECALLPARTYID_BLOCKED) Then
                        Announce(MakeNumSpeakable(gCIDInfo.Number), True)
                    Else
                        If gCIDInfo.Name <> "" Then
                            If UBound(TestName) = 1 Then
                                tmp = TestName(1)
                                tmp = tmp & " " & TestName(0)
                                tmp = tmp.Trim
                            Else
                                tmp = gCIDInfo.Name
                            End If
                            If Len(tmp) = 1 Then
                                tmp = MakeNumSpeakable(gCIDInfo.Number)
                            ElseIf IsNumeric(tmp) Then
                                tmp = MakeNumSpeakable(tmp)
                            End If
                        Else
                            tmp = MakeNumSpeakable(gCIDInfo.Number)
                        End If
                        Announce(tmp, True)
                    End If
                Else
                    If gDetailedLogging = True Then
                        WriteMon("HSPhone", "HSP is not set to announce unknown callers", "", 0, "", 0, True)
                    End If
                End If

                ' The no-match dump option sets auto-answer at one ring, so the answer check below
                ' answers once at least one ring has been counted.
                If gNoMatchDump <> 0 Then
                    If gDetailedLogging = True Then
                        WriteMon("HSPhone", "Setting number of rings to answer to (No Match then dump option is set): 1", "", 0, "", 0, True)
                    End If
                    gAAInProgress = 1
                End If

                If gAutoAddCallers = 1 Then

                    ' Auto-add needs both a name and a number. The first word of the name is taken
                    ' as the last name and the second as the first name, and any further words are
                    ' ignored.
                    If gCIDInfo.Name.Trim <> "" And gCIDInfo.Number.Trim <> "" Then
                        Dim cid As clsContact
                        Dim tarray() As String
                        tarray = Split(gCIDInfo.Name, " ")
                        Matched = False
                        entEnum = PhoneApp.AddressBook.GetEnumerator
                        Do While entEnum.MoveNext

                            adbContact = entEnum.Current
                            ' An existing contact counts as a duplicate when its first and last
                            ' names equal those two words, ignoring case and surrounding spaces.
                            ' In that case no contact is added.
                            If UBound(tarray) >= 1 AndAlso adbContact.First.Trim.ToLower = tarray(1).Trim.ToLower And adbContact.Last.Trim.ToLower = tarray(0).Trim.ToLower Then
                                Matched = True
                                Exit Do
                            End If
                        Loop
                        If entEnum Is Nothing = False Then
                            If TypeOf entEnum Is IDisposable Then
                                TryCast(entEnum, IDisposable).Dispose()
                            End If
                        End If
                        If Matched = False Then
                            ' A one-word name, or a name with an empty word from doubled spaces,
                            ' is not added.
                            If UBound(tarray) >= 1 AndAlso tarray(0) <> "" And tarray(1) <> "" Then
                                'adding
                                cid = New clsContact
                                cid.First = ProperCase(tarray(1))
                                cid.Last = ProperCase(tarray(0))
                                cid.home_phone = FormatPhoneNumber(gCIDInfo.Number)
                                ' The new entry gets flags &H1, its home phone set to the
                                ' formatted number, and value 2 in cidflags when auto-announce is
                                ' on, so later calls from it are announced.
                                cid.flags = &H1
                                cid.LastCalled = Now
                                If gAutoAddAnnounce = 1 Then
                                    cid.cidflags = &H2
                                End If
                                ' A new reference from the database generator keys the entry as
                                ' "K" followed by the reference. The address book is saved at
                                ' once.
                                cid.Ref = gParentPhoneApp.gDataBases.GenContactRef
                                PhoneApp.AddressBook.Add(cid, "K" & cid.Ref.ToString, , )
                                gParentPhoneApp.SaveAddressBook()
                                If gDetailedLogging = True Then
                                    WriteMon("HSPhone", "Adding caller: " & gCIDInfo.Number & " to address book", "", 0, "", 0, True)
                                End If
                            Else
                                WriteMon("HSPhone", "Caller was not added to the address book as the name is not complete.", "", 0, "", 0, True)
                            End If
                        Else
                            WriteMon("HSPhone", "Caller was not added to the address book as the name already exists.", "", 0, "", 0, True)
                        End If
                    Else
                        If gDetailedLogging = True Then
                            WriteMon("HSPhone", "Caller was not added to the address book as there is no name or number information available.", "", 0, "", 0, True)
                        End If
                    End If
                End If
            End If

            ' Raised for every caller ID handled, matched or not, before the answer check.
            gParentPhoneApp.PhoneEvent(gLineNumber, event_values.EV_CID_AVAILABLE, "")

            'finally, if an answer on rings value is set
            If gAAInProgress Then
                If gAAInProgress <= gInRings Then
                    If gAnswerModeExternal = answer_mode_values.ANSWER_MODE_CID_ONLY Or gAnswerModeExternal = answer_mode_values.ANSWER_MODE_DISABLED Then
                        Exit Sub
                    End If
                    If gDetailedLogging = True Then
                        WriteMon("HSPhone", "Answering call in " & gInRings.ToString & " rings", "", 0, "", 0, True)
                    End If
                    gCMExists = True
                    gdriver.Answer()
                    OnConnected(False)
                End If
            ElseIf gMuteRings = 1 Then
                If gRingSupressionInProgress = False Then
                    gdriver.StopMuteRings(False)
                End If
            End If

            Exit Sub
        End If

    End Sub

#End Region

End Class
