' Processes a posted reminders configuration form against the shared sorted list gReminders, whose
' keys are trimmed lower-case labels. Nothing is done unless a button field carries the value
' "Submit". Then exactly one path runs, in this priority order: the first Delete_ row removes a
' record, or else an Add validates and inserts the NEW fields, or else the per-row Label_, Type_,
' Dest_ and Line_ fields edit existing records. Each path that changes the list calls
' SaveReminders and then gSpeech.CreateVoiceCommands. The function returns an empty string on
' success or when there is nothing to do, and a message for the user otherwise.
Imports HomeSeerAPI
Imports Scheduler.Classes

Module Web_UI_Util_Post


    ''' <summary>
    ''' Row fields carry the record's list index as a suffix after the underscore, which Val parses;
    ''' a suffix that is not a number parses as 0 and so targets the first record.
    ''' </summary>
    Public Function HandleRemindersPage(ByRef state As StateObject) As String
        Dim I As Integer
        Dim result As String
        Dim tReminder As New Global_Vars2.Reminder_People
        Dim RReminder As Global_Vars2.Reminder_People
        Dim ID As Integer
        Dim added As Boolean = False
        Dim allrooms As String = ""
        Dim acceptedevent As Boolean = False

        If gReminders.Count > 0 Then
            For I = 0 To gReminders.Count - 1
                RReminder = gReminders.GetByIndex(I)
                If Not RReminder Is Nothing Then
                    allrooms = allrooms & "|" & RReminder.Label & "|"
                End If
            Next
        End If

        If state.lPairs <= 0 Then
            Return ""
        End If
        ' The gate needs a button value of exactly "Submit"; field edits posted without one are
        ' ignored.
        Try
            For I = 0 To state.lPairs - 1
                If state.tPair(I).Name = "Submit" And state.tPair(I).Value = "Submit" Then
                    acceptedevent = True
                ElseIf state.tPair(I).Name = "Add" And state.tPair(I).Value = "Submit" Then
                    acceptedevent = True
                ElseIf state.tPair(I).Name.StartsWith("Delete") And state.tPair(I).Value = "Submit" Then
                    acceptedevent = True
                End If
            Next
        Catch ex As Exception
        End Try
        If acceptedevent = False Then
            Return ""
        End If

        Try
            For I = 0 To state.lPairs - 1
                If state.tPair(I).Name.StartsWith("Delete_") Then
                    ' Mid from position 8 skips the seven characters of "Delete_", so "Delete_3"
                    ' yields index 3.
                    ID = Val(Mid(state.tPair(I).Name, 8).Trim)
                    ' An index outside the list throws and is treated as no record, but the list
                    ' is still saved and the function still returns.
                    Try
                        RReminder = gReminders.GetByIndex(ID)
                    Catch ex As Exception
                        RReminder = Nothing
                    End Try
                    If Not RReminder Is Nothing Then
                        WriteMon("ASR", "Removing reminder configuration: " & RReminder.Label, "", 0, "HomeSeer", 0, True)
                        Try
                            gReminders.RemoveAt(ID)
                        Catch ex As Exception
                        End Try
                        RReminder = Nothing
                    End If
                    SaveReminders()
                    gSpeech.CreateVoiceCommands()
                    ' Only the first delete pair is handled, and returning here also skips the add
                    ' and edit paths.
                    Return ""
                End If
            Next
        Catch ex As Exception
            Return "Exception processing delete: " & ex.Message
        End Try

        Try
            For I = 0 To state.lPairs - 1
                ' The NEW fields are collected whether or not Add was pressed; they are used only
                ' when added is set.
                If state.tPair(I).Name = "NEWLabel" Then
                    tReminder.Label = CleanText(state.tPair(I).Value.Trim)
                ElseIf state.tPair(I).Name = "NEWType" Then
                    ' Val yields 0 for a blank or non-numeric selection, which the type check
                    ' below rejects.
                    tReminder.Type = Val(state.tPair(I).Value.Trim)
                ElseIf state.tPair(I).Name = "NEWDest" Then
                    tReminder.Dest_Info = state.tPair(I).Value.Trim
                ElseIf state.tPair(I).Name = "NEWLine" Then
                    tReminder.Phone_Line = Val(state.tPair(I).Value.Trim)
                ElseIf state.tPair(I).Name = "Add" And state.tPair(I).Value = "Submit" Then
                    added = True
                End If
            Next
        Catch ex As Exception
            Return "Exception processing ADD data: " & ex.Message
        End Try


        If added Then
            Try
                If gReminders.Count > 0 Then
                    For ID = 0 To gReminders.Count - 1
                        RReminder = gReminders.GetByIndex(ID)
                        If Not RReminder Is Nothing Then
                            ' Labels are compared trimmed and case-insensitively, the same way
                            ' they are keyed, so "Kitchen" and " kitchen" collide.
                            If RReminder.Label.Trim.ToLower = tReminder.Label.Trim.ToLower Then
                                Return "The name or label " & tReminder.Label & " is already in use.  Please try again."
                            End If
                        End If
                    Next
                End If

                If tReminder.Label.Trim = "" Then
                    Return "A label/name is required."
                End If
                If tReminder.Type < 1 Then
                    Return "Please select a type of reminder for this name/label."
                End If
                If tReminder.Dest_Info.Trim = "" Then
                    Return "Please enter destination information (phone number, email address, or speaker host:instance)"
                End If
                ' Only phone reminders need a line; other types keep whatever NEWLine parsed to,
                ' possibly 0.
                If tReminder.Type = Reminder_Type.Phone Then
                    If tReminder.Phone_Line < 1 Then
                        Return "For phone reminders, please specify the phone line."
                    End If
                End If
                ' The key is the trimmed lower-case label, the same form that the duplicate check
                ' and IndexOfKey use.
                gReminders.Add(tReminder.Label.Trim.ToLower, tReminder)
                SaveReminders()
                gSpeech.CreateVoiceCommands()
                Return ""
            Catch ex As Exception
                result = "Exception processing Add: " & ex.Message
            End Try
            Return result
        End If

        Try
            ' Records are taken by their index as shown on the form, before any rename re-sorts the list.
            Dim shown(gReminders.Count - 1) As Global_Vars2.Reminder_People
            For ID = 0 To gReminders.Count - 1
                shown(ID) = gReminders.GetByIndex(ID)
            Next
            For I = 0 To state.lPairs - 1
                If state.tPair(I).Name.StartsWith("Label_") Then ' change in the label
                    ' Mid from 7 skips "Label_"; Type_, Dest_ and Line_ are five characters long,
                    ' so those use position 6.
                    ID = Val(Mid(state.tPair(I).Name, 7).Trim)
                    Try
                        RReminder = shown(ID)
                    Catch ex As Exception
                        RReminder = Nothing
                    End Try
                    If Not RReminder Is Nothing Then
                        Dim newLabel As String = CleanText(state.tPair(I).Value.Trim)
                        ' The record's current position is looked up again because earlier renames
                        ' in this pass may have moved it.
                        Dim pos As Integer = gReminders.IndexOfValue(RReminder)
                        Dim other As Integer = gReminders.IndexOfKey(newLabel.Trim.ToLower)
                        ' If the new key is found at the record's own position, the label changed
                        ' only in case or spacing, which is allowed.
                        If other >= 0 And other <> pos Then
                            Return "The name or label " & newLabel & " is already in use.  Please try again."
                        End If
                        RReminder.Label = newLabel
                        Try
                            ' Removing and re-adding re-keys the record, so lookups and sort order
                            ' follow the new label.
                            gReminders.RemoveAt(pos)
                            gReminders.Add(RReminder.Label.Trim.ToLower, RReminder)
                        Catch ex As Exception
                        End Try
                    End If
                End If
                If state.tPair(I).Name.StartsWith("Type_") Then ' change of type
                    ID = Val(Mid(state.tPair(I).Name, 6).Trim)
                    Try
                        RReminder = shown(ID)
                    Catch ex As Exception
                        RReminder = Nothing
                    End Try
                    If Not RReminder Is Nothing Then
                        RReminder.Type = Val(state.tPair(I).Value.Trim)
                    End If
                End If
                If state.tPair(I).Name.StartsWith("Dest_") Then ' change dest
                    ID = Val(Mid(state.tPair(I).Name, 6).Trim)
                    Try
                        RReminder = shown(ID)
                    Catch ex As Exception
                        RReminder = Nothing
                    End Try
                    If Not RReminder Is Nothing Then
                        RReminder.Dest_Info = state.tPair(I).Value.Trim
                    End If
                End If
                If state.tPair(I).Name.StartsWith("Line_") Then ' change phone line
                    ID = Val(Mid(state.tPair(I).Name, 6).Trim)
                    Try
                        RReminder = shown(ID)
                    Catch ex As Exception
                        RReminder = Nothing
                    End Try
                    If Not RReminder Is Nothing Then
                        Dim x As Integer = Val(state.tPair(I).Value.Trim)
                        ' A Type_ change posted earlier in the same form has already been applied,
                        ' so this check uses the updated type when Type_ comes before Line_.
                        If x < 1 And RReminder.Type = Reminder_Type.Phone Then
                            ' Returning here skips SaveReminders, so changes already applied in
                            ' this pass stay in memory only.
                            Return "The phone line is not valid."
                        End If
                        RReminder.Phone_Line = x
                    End If
                End If
            Next
            ' The list is saved and voice commands are rebuilt once after all row edits, even when
            ' no field changed.
            SaveReminders()
            gSpeech.CreateVoiceCommands()
        Catch ex As Exception
            result = "Exception processing record change data: " & ex.Message
            Return result
        End Try
        Return ""
    End Function


End Module
