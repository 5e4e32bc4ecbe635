' Builds the web page that shows timers, counters and global variables in three jQuery tabs, and
' applies the changes the page posts back. GetPage lays out the tabs from Content_Timers,
' Content_Counters and Content_Global_Variables, whose controls carry ids made of a prefix plus an
' encoded name. postBackProc reads those ids back, acts on EventManager or the global-variable
' store, and returns replacement HTML through divToUpdate, keyed by the same div ids. A periodic
' 'action=updatetime' post refreshes only the clock and value divs, while the data-changing
' commands rebuild the whole affected tab.
#Region "Imports"
Imports System.Web
Imports System.Text
Imports HomeSeerAPI
Imports HSCF.Scheduler
Imports Scheduler.Classes
Imports Scheduler.clsJQuery

#End Region

''' <summary>
''' Page builder for this single page. It declares no fields of its own, so each tab is rebuilt from
''' EventManager and GlobalSysVariables every time it is rendered.
''' </summary>
Friend Class GVars_Timers_Counters_PageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder

#Region "Constructors"

    ''' <summary>
    ''' Initializes this builder object given the name of the web page it will build.
    ''' </summary>
    ''' <param name="pagename"></param>
    ''' <remarks></remarks>
    Sub New(ByVal pagename As String)
        ' The base builder stores the page name, and every control constructor in this class later
        ' reads it back as PageName.
        MyBase.New(pagename)
    End Sub

#End Region

#Region "Postbacks"

    ''' <summary>
    ''' Works in two phases. The loop over the posted fields runs single-field commands at once:
    ''' timer and counter buttons, new timer or counter names, deletes and the updatetime poll. For
    ''' commands that need several fields it only records what they need. After the loop, Set To on
    ''' a timer and Update, Clear and Add on global variables run with every field read. Flags then
    ''' pick which tabs are rebuilt into divToUpdate, and the base postBackProc runs last.
    ''' </summary>
    Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String

        'Handle possible updates to the web page here


        'this returns a collection of key value pairs that represent the posted data
        Dim parts As Specialized.NameValueCollection = HttpUtility.ParseQueryString(Data)

        Dim ky As String = "", sv As String = ""
        ' VarName is shared by the NewVar, Update_, Delete_ and Clear_ paths. Whichever of those
        ' fields is read last in the loop decides the name that the post-loop steps use.
        Dim VarName As String = "", nGVT As Integer, VarValue As String = ""
        ' These three flags record which global-variable command was posted. The command then runs
        ' after the loop, once all Value_ and NewVar_ fields have been read.
        Dim newVar As Boolean = False, valueVar As Boolean = False, nameVar As Boolean = False
        ' Keyed by the lowercased variable name. It is filled from the Value_ fields and read only
        ' by the Update step after the loop.
        Dim valueVars As SortedList = New SortedList()
        ' ResetTo and Reset_Timer2 come from the Set To button. TimerResets comes from the
        ' TimeSpan_ picker fields, which may be posted before or after that button.
        Dim TimerName As String = "", ResetTo As Boolean = False, TimerResets As New SortedList()
        ' Reset_Counter2 holds the decoded name for whichever counter command is running.
        ' Reset_Timer2 keeps the Set To timer name for the step after the loop.
        Dim Reset_Timer2 As String = "", Reset_Counter2 As String = ""
        ' Set by Get_Counter_Action_Value only when an Amount_ field for the counter holds a
        ' readable number.
        Dim CVal As Double
        ' Each flag asks for one whole tab to be rebuilt after all commands have run.
        Dim GlobalVarUpdated As Boolean = False, TimerUpdated As Boolean = False, CounterUpdated As Boolean = False

        ' If nothing was parsed, no command runs and control falls straight through to the base
        ' postBackProc.
        If parts Is Nothing = False Then

            For i As Integer = 0 To parts.Count - 1
                ky = parts.GetKey(i)

                ' GetKey gives Nothing for a field posted without a name. That field becomes an
                ' empty key and is skipped.
                If ky Is Nothing Then ky = ""

                If String.IsNullOrEmpty(ky.Trim) = False Then
                    ' Values are trimmed here once, so the prefix tests below see no surrounding
                    ' spaces.
                    sv = parts.Item(ky).Trim
                    If sv Is Nothing Then sv = ""

                    ' Keys starting with TNAME are kept out of new-timer handling. The NewCounter
                    ' test further down is not under this guard.
                    If ky.StartsWith("TNAME") = False Then
                        If ky.StartsWith("NewTimer") Then
                            ky = ky.Replace("101", "")
                            ' An empty name does nothing. A name containing '(' skips all further
                            ' checks for this field through Continue For, so no timer is added and
                            ' no message is shown.
                            If StringIsNullOrEmpty(sv.Trim) = False Then
                                If sv.Contains("(") Then Continue For
                                Try
                                    ' A name that already exists produces a popup instead of a
                                    ' second timer. AddTimer returning False produces a different
                                    ' popup.
                                    If EventManager.TimerExists(sv.Trim) Then
                                        pageCommands.Add("popmessage", "The new timer name provided (" & sv.Trim & ") already exists as a timer.  Please choose another.")
                                    Else
                                        If EventManager.AddTimer(New clsTIMER(sv.Trim)) = False Then
                                            pageCommands.Add("popmessage", "Failed to add the new timer to the system.  Please try again.")
                                        End If
                                    End If
                                    ' The Timers tab is rebuilt whether or not the add worked. An
                                    ' exception skips this flag and is swallowed, so nothing is
                                    ' redrawn in that case.
                                    TimerUpdated = True
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    End If

                    ' Same rules as the new-timer field: empty names are ignored, names with '('
                    ' are skipped, and duplicates or failed adds raise a popup.
                    If ky.StartsWith("NewCounter") Then
                        ky = ky.Replace("101", "")
                        If StringIsNullOrEmpty(sv.Trim) = False Then
                            If sv.Contains("(") Then Continue For
                            Try
                                If EventManager.CounterExists(sv.Trim) Then
                                    pageCommands.Add("popmessage", "The new counter name provided (" & sv.Trim & ") already exists as a counter.  Please choose another.")
                                Else
                                    If EventManager.AddCounter(New clsCOUNTER(sv.Trim)) = False Then
                                        pageCommands.Add("popmessage", "Failed to add the new counter to the system.  Please try again.")
                                    End If
                                End If
                                ' Rebuilding the Counters tab shows the new row, or the unchanged
                                ' list after a refused name.
                                CounterUpdated = True
                            Catch ex As Exception

                            End Try
                        End If
                    End If


                    'Note clock is run in updatetime which is called periodically
                    'by the page javascript
                    If ky.Trim = "action" And sv.Trim = "updatetime" Then

                        ' Handles the periodic poll. It writes only small divs, not whole tabs:
                        ' one FormatTimeSpan and one status text per timer, and one ToString per
                        ' counter.
                        Dim uName As String = ""

                        'Timer Clock Updates
                        Dim TMRS() As clsTIMER = EventManager.GetTimers()
                        ' GetTimers may return Nothing or contain Nothing entries, and both are
                        ' skipped. Timers with blank names are skipped too, since a blank name
                        ' cannot form a div id.
                        If TMRS Is Nothing = False Then
                            For Each uTMR As clsTIMER In TMRS
                                If uTMR Is Nothing = False Then
                                    uName = uTMR.TimerName
                                    If uName Is Nothing = False AndAlso String.IsNullOrEmpty(uName.Trim) = False Then

                                        ' The div id is built exactly as in Content_Timers,
                                        ' 'CurrentTimer_' plus EncodeHex of the trimmed name, so
                                        ' the value lands in that timer's row. T_Clock(Now) is
                                        ' read at poll time.
                                        divToUpdate.Add("CurrentTimer_" & EncodeHex(uName.Trim), FormatTimeSpan(uTMR.T_Clock(Now)))

                                        ' The status text is 'Running' or empty. Content_Timers
                                        ' emits the RunStatus_ div only for timers that were
                                        ' running when the tab was built, so a timer stopped at
                                        ' build time has no such div for this write to fill.
                                        If uTMR.Running Then
                                            divToUpdate.Add("RunStatus_" & EncodeHex(uName.Trim), "Running")
                                        Else
                                            divToUpdate.Add("RunStatus_" & EncodeHex(uName.Trim), "")
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        'Counter Value Updates
                        Dim CNTS() As clsCOUNTER = EventManager.GetCounters
                        If CNTS Is Nothing = False Then
                            For Each uCNT As clsCOUNTER In CNTS
                                If uCNT Is Nothing = False Then
                                    uName = uCNT.CounterName
                                    If uName Is Nothing = False AndAlso String.IsNullOrEmpty(uName.Trim) = False Then
                                        ' Uses the same id scheme as Content_Counters and shows
                                        ' the value with its default ToString formatting.
                                        divToUpdate.Add("CurrentCounter_" & EncodeHex(uName.Trim), uCNT.Value.ToString)
                                    End If
                                End If
                            Next

                        End If

                    End If

                    ' NewVar carries the typed name of a new variable. HtmlDecode and the
                    ' '___'-to-space swap are applied as for the other variable names, so a typed
                    ' 'Tank___Level' becomes 'Tank Level'.
                    If ky.Trim = "NewVar" Then
                        If String.IsNullOrEmpty(sv.Trim) = False Then
                            VarName = sv.Trim
                            VarName = HttpUtility.HtmlDecode(VarName)
                            VarName = Replace(VarName, "___", " ")
                        End If
                    ElseIf ky.Trim = "NewVar_GVType" Then
                        If String.IsNullOrEmpty(sv.Trim) = False Then
                            GlobalVarUpdated = True
                            ' Val reads the leading number of the posted option value, and a
                            ' result of 0 is replaced by t_String. Val also gives 0 for
                            ' non-numeric text, so 'abc' ends up as t_String, while '3' stays 3.
                            nGVT = CInt(Val(sv.Trim))
                            If nGVT = 0 Then nGVT = CInt(GlobalVariableTypes.t_String)
                        End If
                    ElseIf ky.Trim = "NewVar_Value" Then
                        ' Used only by the Add step after the loop. The Update step overwrites
                        ' VarValue from valueVars instead.
                        VarValue = sv
                    ElseIf ky.Trim.StartsWith("Value_") Then
                        Dim valName As String = ""
                        ' The text after the six characters of 'Value_' is decoded like the other
                        ' names and lowercased to match the lookup in the Update step. Example:
                        ' 'Value_Tank___Level' gives 'tank level'.
                        valName = Replace(HttpUtility.HtmlDecode(ky.Trim.Substring(6)), "___", " ").ToLower
                        If String.IsNullOrEmpty(valName.Trim) = False Then
                            GlobalVarUpdated = True
                            Try
                                ' SortedList.Add throws on a repeated key. That exception is
                                ' swallowed, so the first value posted for a name is the one kept.
                                valueVars.Add(valName, sv)
                            Catch ex As Exception

                            End Try
                        End If

                    ElseIf ky.Trim.StartsWith("TimeSpan_") Then
                        ' The nine characters of 'TimeSpan_' are dropped and the rest is passed to
                        ' DecodeHex. This yields the same name form as the ResetTo_ button, so the
                        ' two can be paired after the loop.
                        TimerName = DecodeHex(ky.Trim.Substring(9))
                        Try
                            ' TimeSpan.Parse accepts forms such as '1.02:03:04' (1 day, 2 h, 3
                            ' min, 4 s). Text it cannot read throws, the exception is swallowed
                            ' and no entry is made, which the Set To step reports as an unreadable
                            ' time.
                            TimerResets.Add(TimerName, TimeSpan.Parse(sv))
                        Catch ex As Exception

                        End Try
                    ElseIf ky.Trim.ToLower = "id" Then
                        ' The 'id' value is matched against the button prefixes made by the
                        ' Content_ methods. The underscore sits at a different place in each
                        ' prefix, so 'Reset_' never matches 'ResetTo_' or 'ResetCTo_', and
                        ' 'Delete_' never matches 'DeleteTimer_' or 'DeleteCounter_'.
                        If sv.Trim = "NewVar_Add" Then
                            GlobalVarUpdated = True
                            newVar = True
                        ElseIf sv.Trim.StartsWith("Update_") Then
                            GlobalVarUpdated = True
                            ' The text after the seven characters of 'Update_' is the name as
                            ' encoded in Content_Global_Variables, so it is decoded in reverse
                            ' order. The update itself waits until after the loop because it needs
                            ' the matching Value_ field.
                            VarName = sv.Trim.Substring(7)
                            VarName = HttpUtility.HtmlDecode(VarName)
                            VarName = Replace(VarName, "___", " ")
                            valueVar = True
                        ElseIf sv.Trim.StartsWith("Delete_") Then
                            ' Delete runs at once because it needs no other field, and a blank
                            ' name is skipped. The message div is always rewritten, empty on
                            ' success, so an older error is cleared.
                            GlobalVarUpdated = True
                            VarName = sv.Trim.Substring(7)
                            VarName = HttpUtility.HtmlDecode(VarName)
                            VarName = Replace(VarName, "___", " ")
                            Dim err As String = ""
                            Try
                                If String.IsNullOrEmpty(VarName.Trim) = False Then DeleteVar_Real(VarName)
                            Catch ex As Exception
                                err = "Exception Deleting Global Variable (" & VarName & "): " & ex.Message
                            End Try
                            If String.IsNullOrEmpty(err.Trim) = False Then
                                Dim errsend As String = ""
                                ' Error text is wrapped in bold red font markup. Every message div
                                ' in this class uses the same wrapping.
                                errsend &= "<b>" & HTML_StartFont("#FF0000") & err
                                errsend &= "</font></b><br>" & vbCrLf
                                divToUpdate.Add("Global_Var_Message", errsend)
                            Else
                                divToUpdate.Add("Global_Var_Message", "")
                            End If
                        ElseIf sv.Trim.StartsWith("Clear_") Then
                            ' The text after the six characters of 'Clear_' is decoded the same
                            ' way. Clearing also waits until after the loop; here only nameVar is
                            ' set.
                            GlobalVarUpdated = True
                            VarName = sv.Trim.Substring(6)
                            VarName = HttpUtility.HtmlDecode(VarName)
                            VarName = Replace(VarName, "___", " ")
                            nameVar = True
                        ElseIf sv.Trim.StartsWith("Stop_") Then
                            ' Stop, Resume and Restart share one shape. Each decodes the name
                            ' after its prefix, looks the timer up and calls one method with Now,
                            ' then reports 'not found' or an exception in Timer_Message.
                            ' TimerUpdated then rebuilds the tab so the buttons match the new
                            ' state.
                            TimerUpdated = True
                            TimerName = DecodeHex(sv.Trim.Substring(5))
                            If String.IsNullOrEmpty(TimerName.Trim) = False Then
                                Dim err As String = ""
                                Dim v As clsTIMER = Nothing
                                Try
                                    v = EventManager.TimerGet(TimerName.Trim)
                                    If v Is Nothing = False Then
                                        v.T_Stop(Now)
                                        'Note we don't update the time right away, it will be done in the updatetime routine
                                    Else
                                        err = "Timer " & TimerName & " was not found."
                                    End If
                                Catch ex As Exception
                                    err = "Exception with STOP on Timer (" & TimerName & "): " & ex.Message
                                End Try
                                If String.IsNullOrEmpty(err.Trim) = False Then
                                    Dim errsend As String = ""
                                    errsend &= "<b>" & HTML_StartFont("#FF0000") & err
                                    errsend &= "</font></b><br>" & vbCrLf
                                    divToUpdate.Add("Timer_Message", errsend)
                                Else
                                    divToUpdate.Add("Timer_Message", "")
                                End If
                            End If
                        ElseIf sv.Trim.StartsWith("Resume_") Then
                            TimerUpdated = True
                            ' 'Resume_' is seven characters long, so the encoded name starts at
                            ' index 7.
                            TimerName = DecodeHex(sv.Trim.Substring(7))
                            If String.IsNullOrEmpty(TimerName.Trim) = False Then
                                Dim err As String = ""
                                Dim v As clsTIMER = Nothing
                                Try
                                    v = EventManager.TimerGet(TimerName.Trim)
                                    If v Is Nothing = False Then
                                        v.T_Resume(Now)
                                        'Note we don't update the time right away, it will be done in the updatetime routine
                                    Else
                                        err = "Timer " & TimerName & " was not found."
                                    End If
                                Catch ex As Exception
                                    err = "Exception with RESUME on Timer (" & TimerName & "): " & ex.Message
                                End Try
                                If String.IsNullOrEmpty(err.Trim) = False Then
                                    Dim errsend As String = ""
                                    errsend &= "<b>" & HTML_StartFont("#FF0000") & err
                                    errsend &= "</font></b><br>" & vbCrLf
                                    divToUpdate.Add("Timer_Message", errsend)
                                Else
                                    divToUpdate.Add("Timer_Message", "")
                                End If
                            End If
                        ElseIf sv.Trim.StartsWith("Reset_") Then
                            ' Reset sets the timer back to zero at Now. Unlike Stop and Resume, it
                            ' writes no message: a missing timer or an exception leaves the timer
                            ' as it was without any report.
                            TimerUpdated = True
                            TimerName = DecodeHex(sv.Trim.Substring(6))
                            Dim TMR As clsTIMER = Nothing
                            Try
                                TMR = EventManager.TimerGet(TimerName.Trim)
                                If TMR Is Nothing = False Then
                                    TMR.T_ResetTo(New TimeSpan(0, 0, 0), Now)
                                    'Note we don't update the time right away, it will be done in the updatetime routine
                                End If
                            Catch ex As Exception

                            End Try
                        ElseIf sv.Trim.StartsWith("Restart_") Then
                            TimerUpdated = True
                            ' 'Restart_' is eight characters. T_Start_Restart is also the only
                            ' start action offered for a stopped timer.
                            TimerName = DecodeHex(sv.Trim.Substring(8))
                            If String.IsNullOrEmpty(TimerName.Trim) = False Then
                                Dim err As String = ""
                                Dim v As clsTIMER = Nothing
                                Try
                                    v = EventManager.TimerGet(TimerName.Trim)
                                    If v Is Nothing = False Then
                                        v.T_Start_Restart(Now)
                                        'Note we don't update the time right away, it will be done in the updatetime routine
                                    Else
                                        err = "Timer " & TimerName & " was not found."
                                    End If
                                Catch ex As Exception
                                    err = "Exception with START/RESTART on Timer (" & TimerName & "): " & ex.Message
                                End Try
                                If String.IsNullOrEmpty(err.Trim) = False Then
                                    Dim errsend As String = ""
                                    errsend &= "<b>" & HTML_StartFont("#FF0000") & err
                                    errsend &= "</font></b><br>" & vbCrLf
                                    divToUpdate.Add("Timer_Message", errsend)
                                Else
                                    divToUpdate.Add("Timer_Message", "")
                                End If
                            End If
                        ElseIf sv.Trim.StartsWith("ResetTo_") Then
                            ' Set To only records the name here; the reset is applied after the
                            ' loop, once the TimeSpan_ field has been read wherever it sits in the
                            ' post. If several ResetTo_ ids were read, the last one wins.
                            TimerUpdated = True
                            TimerName = DecodeHex(sv.Trim.Substring(8))
                            Reset_Timer2 = TimerName
                            ResetTo = True

                        ElseIf sv.Trim.StartsWith("Increment_") Then
                            ' Increment, Decrement and Reset share one shape. Each decodes the
                            ' name after its prefix and looks the counter up. It uses the Amount_
                            ' value if a numeric one was posted, otherwise the no-argument form,
                            ' then queues a counter trigger evaluation. Example: Amount '2.5'
                            ' gives Increment(2.5), while an empty Amount gives Increment().
                            CounterUpdated = True
                            Reset_Counter2 = DecodeHex(sv.Trim.Substring(10))
                            If String.IsNullOrEmpty(Reset_Counter2.Trim) = False Then
                                Dim err As String = ""
                                Dim uc As clsCOUNTER = Nothing
                                Try
                                    uc = EventManager.CounterGet(Reset_Counter2.Trim)
                                    If uc Is Nothing = False Then
                                        If Get_Counter_Action_Value(parts, Reset_Counter2, CVal) Then
                                            uc.Increment(CVal)
                                        Else
                                            uc.Increment()
                                        End If
                                        ' Only a counter that was found and changed queues a
                                        ' clsEventTriggerEval_COUNTER stamped with Now. A missing
                                        ' counter or an exception queues nothing.
                                        TriggerEvalEnqueue(New clsEventTriggerEval_COUNTER With {.TimeVal = Now, .CounterName = Reset_Counter2})
                                    Else
                                        err = "Counter " & Reset_Counter2 & " was not found."
                                    End If
                                Catch ex As Exception
                                    err = "Exception with Increment on Counter (" & Reset_Counter2 & "): " & ex.Message
                                End Try
                                If String.IsNullOrEmpty(err.Trim) = False Then
                                    Dim errsend As String = ""
                                    errsend &= "<b>" & HTML_StartFont("#FF0000") & err
                                    errsend &= "</font></b><br>" & vbCrLf
                                    divToUpdate.Add("Counter_Message", errsend)
                                Else
                                    divToUpdate.Add("Counter_Message", "")
                                End If
                            End If
                        ElseIf sv.Trim.StartsWith("Decrement_") Then
                            CounterUpdated = True
                            ' 'Decrement_' is ten characters, the same length as 'Increment_'.
                            Reset_Counter2 = DecodeHex(sv.Trim.Substring(10))
                            If String.IsNullOrEmpty(Reset_Counter2.Trim) = False Then
                                Dim err As String = ""
                                Dim uc As clsCOUNTER = Nothing
                                Try
                                    uc = EventManager.CounterGet(Reset_Counter2.Trim)
                                    If uc Is Nothing = False Then
                                        If Get_Counter_Action_Value(parts, Reset_Counter2, CVal) Then
                                            uc.Decrement(CVal)
                                        Else
                                            uc.Decrement()
                                        End If
                                        TriggerEvalEnqueue(New clsEventTriggerEval_COUNTER With {.TimeVal = Now, .CounterName = Reset_Counter2})
                                    Else
                                        err = "Counter " & Reset_Counter2 & " was not found."
                                    End If
                                Catch ex As Exception
                                    err = "Exception with Decrement on Counter (" & Reset_Counter2 & "): " & ex.Message
                                End Try
                                If String.IsNullOrEmpty(err.Trim) = False Then
                                    Dim errsend As String = ""
                                    errsend &= "<b>" & HTML_StartFont("#FF0000") & err
                                    errsend &= "</font></b><br>" & vbCrLf
                                    divToUpdate.Add("Counter_Message", errsend)
                                Else
                                    divToUpdate.Add("Counter_Message", "")
                                End If
                            End If
                        ElseIf sv.Trim.StartsWith("ResetCTo_") Then
                            CounterUpdated = True
                            ' 'ResetCTo_' is nine characters. With no usable Amount, the
                            ' no-argument Reset() is called.
                            Reset_Counter2 = DecodeHex(sv.Trim.Substring(9))
                            If String.IsNullOrEmpty(Reset_Counter2.Trim) = False Then
                                Dim err As String = ""
                                Dim uc As clsCOUNTER = Nothing
                                Try
                                    uc = EventManager.CounterGet(Reset_Counter2.Trim)
                                    If uc Is Nothing = False Then
                                        If Get_Counter_Action_Value(parts, Reset_Counter2, CVal) Then
                                            uc.Reset(CVal)
                                        Else
                                            uc.Reset()
                                        End If
                                        TriggerEvalEnqueue(New clsEventTriggerEval_COUNTER With {.TimeVal = Now, .CounterName = Reset_Counter2})
                                    Else
                                        err = "Counter " & Reset_Counter2 & " was not found."
                                    End If
                                Catch ex As Exception
                                    err = "Exception with Reset on Counter (" & Reset_Counter2 & "): " & ex.Message
                                End Try
                                If String.IsNullOrEmpty(err.Trim) = False Then
                                    Dim errsend As String = ""
                                    errsend &= "<b>" & HTML_StartFont("#FF0000") & err
                                    errsend &= "</font></b><br>" & vbCrLf
                                    divToUpdate.Add("Counter_Message", errsend)
                                Else
                                    divToUpdate.Add("Counter_Message", "")
                                End If
                            End If
                        ElseIf sv.Trim.StartsWith("DeleteTimer_") Then
                            ' 'DeleteTimer_' is twelve characters. A False result from TimerRemove
                            ' is reported as the timer being in use by an event, and the tab is
                            ' rebuilt either way.
                            TimerName = DecodeHex(sv.Trim.Substring(12))
                            If EventManager.TimerRemove(TimerName) = False Then
                                pageCommands.Add("popmessage", "Timer is in use by an event so it cannot be deleted.")
                            End If
                            TimerUpdated = True
                        ElseIf sv.Trim.StartsWith("DeleteCounter_") Then
                            ' 'DeleteCounter_' is fourteen characters, and the command is handled
                            ' just like a timer delete.
                            Reset_Counter2 = DecodeHex(sv.Trim.Substring(14))
                            If EventManager.CounterRemove(Reset_Counter2) = False Then
                                pageCommands.Add("popmessage", "Counter is in use by an event so it cannot be deleted.")
                            End If
                            CounterUpdated = True
                        End If
                    End If
                End If
            Next
        End If

        ' Runs the recorded Set To after every field has been read. Example: a ResetTo_ button for
        ' 'Pump' plus a TimeSpan_ field '00:10:00' sets Pump to ten minutes at Now. If that field
        ' had failed to parse, TimerResets has no 'Pump' key and the 'could not be read' message
        ' appears instead.
        If ResetTo = True AndAlso String.IsNullOrEmpty(Reset_Timer2.Trim) = False Then
            If String.IsNullOrEmpty(Reset_Timer2.Trim) = False Then
                TimerUpdated = True
                Dim err As String = ""
                Dim v As clsTIMER = Nothing
                Try
                    v = EventManager.TimerGet(Reset_Timer2.Trim)
                    ' The order of tests matters. A found timer with no parsed time gives the
                    ' unreadable message, a found timer with a time is reset, and only a missing
                    ' timer reaches 'not found'.
                    If v Is Nothing = False AndAlso TimerResets.ContainsKey(Reset_Timer2) = False Then
                        err = "The time entered for Timer " & Reset_Timer2 & " could not be read."
                    ElseIf v Is Nothing = False Then
                        v.T_ResetTo(TimerResets(Reset_Timer2), Now)
                        'Note we don't update the time right away, it will be done in the updatetime routine
                    Else
                        err = "Timer " & Reset_Timer2 & " was not found."
                    End If
                Catch ex As Exception
                    err = "Exception with RESET TO on Timer (" & Reset_Timer2 & "): " & ex.Message
                End Try
                If String.IsNullOrEmpty(err.Trim) = False Then
                    Dim errsend As String = ""
                    errsend &= "<b>" & HTML_StartFont("#FF0000") & err
                    errsend &= "</font></b><br>" & vbCrLf
                    divToUpdate.Add("Timer_Message", errsend)
                Else
                    divToUpdate.Add("Timer_Message", "")
                End If
            End If
        End If

        ' Runs the recorded Update. The new text comes from the Value_ field with the same
        ' lowercased name. An empty or absent value makes this step do nothing, and no message div
        ' is touched.
        If valueVar = True AndAlso String.IsNullOrEmpty(VarName.Trim) = False Then
            GlobalVarUpdated = True
            VarValue = ""
            Try
                VarValue = valueVars(VarName.Trim.ToLower).ToString
            Catch ex As Exception
                VarValue = ""
            End Try
            If String.IsNullOrEmpty(VarValue.Trim) = False Then
                'Attempt to update the value
                Dim res As Object = Nothing
                Dim sRes As String = ""
                Dim GVarType As GlobalVariableTypes = GlobalVariableTypes.t_Unknown
                Try
                    ' GetVar_Real returns the current value, and its runtime type decides how
                    ' GlobalVarUpdate parses the new text. An Integer variable, for instance,
                    ' accepts only text Integer.TryParse can read. A Nothing value is left alone.
                    res = GetVar_Real(VarName)
                    If res Is Nothing = False Then
                        GVarType = GlobalVariableType(res)
                        ' GlobalVarUpdate saves the existing object back under the name and then
                        ' saves the parsed new text. It writes Global_Var_Message itself and
                        ' leaves its last message in sRes.
                        GlobalVarUpdate(sRes, res, GVarType, VarValue, VarName)
                    End If
                Catch ex As Exception
                    sRes = "Exception applying update to Global Variable (" & VarName & "): " & ex.Message
                End Try
                If String.IsNullOrEmpty(sRes.Trim) = False Then
                    Dim errsend As String = ""
                    errsend &= "<b>" & HTML_StartFont("#FF0000") & sRes
                    errsend &= "</font></b><br>" & vbCrLf
                    divToUpdate.Add("Global_Var_Message", errsend)
                Else
                    divToUpdate.Add("Global_Var_Message", "")
                End If
            End If
        End If

        ' Clear replaces the stored value with the default object of the same type from
        ' CreateGlobalVariableObject, keeping the variable and its type. Example: an Integer
        ' holding 42 becomes 0.
        If nameVar = True AndAlso String.IsNullOrEmpty(VarName.Trim) = False Then
            GlobalVarUpdated = True
            Dim res As Object = Nothing
            Dim sRes As String = ""
            Dim GVarType As GlobalVariableTypes = GlobalVariableTypes.t_Unknown
            Try
                res = GetVar_Real(VarName)
                If res Is Nothing = False Then
                    GVarType = GlobalVariableType(res)
                    Dim UpdateObj As Object = Nothing
                    UpdateObj = CreateGlobalVariableObject(GVarType)
                    If GlobalSysVariables Is Nothing = False AndAlso GlobalSysVariables.Count > 0 Then
                        ' Writes straight into GlobalSysVariables under the trimmed, lowercased
                        ' name, and only when that key already exists. No SaveVar_Real call is
                        ' made on this path.
                        If GlobalSysVariables.ContainsKey(VarName.Trim.ToLower) Then
                            GlobalSysVariables(VarName.Trim.ToLower) = UpdateObj
                        End If
                    End If
                End If
            Catch ex As Exception
                sRes = "Exception clearing Global Variable (" & VarName & "): " & ex.Message
            End Try
            If String.IsNullOrEmpty(sRes.Trim) = False Then
                Dim errsend As String = ""
                errsend &= "<b>" & HTML_StartFont("#FF0000") & sRes
                errsend &= "</font></b><br>" & vbCrLf
                divToUpdate.Add("Global_Var_Message", errsend)
            Else
                divToUpdate.Add("Global_Var_Message", "")
            End If

        End If

        ' Add runs last of the variable steps. The type comes from NewVar_GVType, the name from
        ' NewVar and the starting text from NewVar_Value.
        If newVar = True Then

            GlobalVarUpdated = True

            'Ensure GVType is in range
            If System.Enum.IsDefined(GetType(GlobalVariableTypes), nGVT) = False Then nGVT = CInt(GlobalVariableTypes.t_String)

            ' With no name typed, Add does nothing and posts no message, though the tab is still
            ' rebuilt.
            If String.IsNullOrEmpty(VarName.Trim) = False Then
                'Attempt to create the variable
                Dim sRes As String = ""
                Dim GVarType As GlobalVariableTypes = GlobalVariableTypes.t_Unknown
                Try
                    ' A non-empty result from CreateVar_Real, or an exception message, is treated
                    ' as failure. That text is shown and the value step is skipped.
                    sRes = CreateVar_Real(VarName)
                Catch ex As Exception
                    sRes = ex.Message
                End Try

                If String.IsNullOrEmpty(sRes.Trim) = False Then
                    Dim errsend As String = ""
                    errsend &= "<b>" & HTML_StartFont("#FF0000") & sRes
                    errsend &= "</font></b><br>" & vbCrLf
                    divToUpdate.Add("Global_Var_Message", errsend)
                Else
                    'Attempt to update the value
                    GVarType = CType(nGVT, GlobalVariableTypes)
                    ' The new variable first gets the default object for the chosen type, then
                    ' GlobalVarUpdate parses NewVar_Value into that type. Example: type Integer
                    ' with value '12' saves 0 and then 12; value 'x' leaves 0 and shows the parse
                    ' message.
                    Dim obj As Object = CreateGlobalVariableObject(GVarType)
                    GlobalVarUpdate(sRes, obj, GVarType, VarValue, VarName)
                End If
            End If

        End If

        ' Each flagged tab is rebuilt in full and sent under the tab div id that GetPage gave it,
        ' replacing that tab's content.
        If GlobalVarUpdated = True Then
            divToUpdate.Add("Slide_GlobalVars_content", Content_Global_Variables())
        End If

        If TimerUpdated = True Then
            divToUpdate.Add("Slide_Timers_content", Content_Timers())
        End If

        If CounterUpdated = True Then
            divToUpdate.Add("Slide_Counters_content", Content_Counters())
        End If

        'process data posted back from the web page
        'this would be useful for custom links.
        Return MyBase.postBackProc(state, Data)

    End Function

    ''' <summary>
    ''' Looks for the Amount_ field whose decoded name equals CName, ignoring case and outer spaces.
    ''' Returns True with CVal set only when IsNumeric and Double.TryParse both accept that field's
    ''' text. Returns False for no fields, a blank name, no matching field, or an empty or
    ''' non-numeric amount. On False the caller uses the counter's default step.
    ''' </summary>
    Private Function Get_Counter_Action_Value(ByRef parts As Specialized.NameValueCollection, ByVal CName As String, ByRef CVal As Double) As Boolean

        If parts Is Nothing = True Then Return False
        If parts.Count < 1 Then Return False
        If CName Is Nothing = True Then Return False
        If String.IsNullOrEmpty(CName.Trim) = True Then Return False

        ' CVal is set to 0 before the search, so a False result from here on leaves it at 0. The
        ' early returns above leave it as passed in.
        CVal = 0
        Dim ky As String = ""
        Dim sv As String = ""

        Try

            For i As Integer = 0 To parts.Count - 1
                ky = parts.GetKey(i)

                If ky Is Nothing Then ky = ""

                If String.IsNullOrEmpty(ky.Trim) = False Then

                    ' Fields are scanned in posted order, and the first matching Amount_ field
                    ' decides the result.
                    sv = parts.Item(ky).Trim

                    If ky.Trim.StartsWith("Amount_") Then
                        ' The text after the seven characters of 'Amount_' is decoded and compared
                        ' with the counter name. Example: a field for counter 'Rain Days' holding
                        ' ' 3 ' returns True with CVal 3.
                        If DecodeHex(ky.Trim.Substring(7)).Trim.ToLower = CName.Trim.ToLower Then
                            If sv Is Nothing Then
                                'Control does not exist
                                Return False
                            ElseIf String.IsNullOrEmpty(sv.Trim) = True Then
                                'Value empty
                                Return False
                            ElseIf IsNumeric(sv.Trim) = False Then
                                'Value not numeric
                                Return False
                            Else
                                ' IsNumeric screens the text first, and Double.TryParse produces
                                ' the value. Both must accept it.
                                If Double.TryParse(sv.Trim, CVal) = True Then
                                    Return True
                                Else
                                    'Value could not read as double
                                    Return False
                                End If
                            End If
                        End If
                    End If

                End If

            Next

        Catch ex As Exception
            ' An exception is logged through WriteMon and treated as no amount, so the counter
            ' still gets its default step.
            WriteMon("Error", "Exception getting value from Counter Action in Counters web page: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Saves obj under VarName and, if that save reports nothing, parses VarValueHold into the .NET
    ''' type named by GVT and saves that value too. The first save sets the variable's type and the
    ''' second applies the text. Messages go to Global_Var_Message and are also left in sRes, and an
    ''' empty message clears the div. A Nothing obj does nothing.
    ''' </summary>
    Private Sub GlobalVarUpdate(ByRef sRes As String, ByRef obj As Object, ByRef GVT As GlobalVariableTypes, ByRef VarValueHold As String, ByVal VarName As String)
        Try
            If obj Is Nothing = False Then
                'Attempt to update the value
                sRes = ""
                Try
                    ' A non-empty result from SaveVar_Real is treated as an error message.
                    sRes = SaveVar_Real(VarName.Trim, obj)
                Catch ex As Exception
                    sRes = ex.Message
                End Try
                If String.IsNullOrEmpty(sRes.Trim) = False Then
                    Dim errsend As String = ""
                    errsend &= "<b>" & HTML_StartFont("#FF0000") & sRes
                    errsend &= "</font></b><br>" & vbCrLf
                    divToUpdate.Add("Global_Var_Message", errsend)
                Else
                    ' If the text is Nothing, only the first save happens and the message div is
                    ' cleared.
                    If VarValueHold Is Nothing = False Then
                        sRes = ""
                        ' Each case uses that type's own TryParse, so range matters: '300' fails
                        ' for Byte (0 to 255) and '-1' fails for UInteger. A failed parse leaves
                        ' the first saved value in place and shows the parse message. Empty text
                        ' fails for every case except t_String.
                        Select Case GVT
                            Case GlobalVariableTypes.t_Boolean
                                Dim bv As Boolean = False
                                ' Boolean.TryParse accepts 'True' or 'False' in any letter case,
                                ' but not '1' or '0'.
                                If Boolean.TryParse(VarValueHold, bv) = True Then
                                    Try
                                        sRes = SaveVar_Real(VarName.Trim, bv)
                                    Catch ex As Exception
                                        sRes = ex.Message
                                    End Try
                                Else
                                    sRes = "The initial value could not be parsed into the variable type created."
                                End If
                            Case GlobalVariableTypes.t_Byte
                                Dim bv As Byte = Nothing
                                If Byte.TryParse(VarValueHold, bv) = True Then
                                    Try
                                        sRes = SaveVar_Real(VarName.Trim, bv)
                                    Catch ex As Exception
                                        sRes = ex.Message
                                    End Try
                                Else
                                    sRes = "The initial value could not be parsed into the variable type created."
                                End If
                            Case GlobalVariableTypes.t_Date
                                Dim bv As Date = Nothing
                                ' Date.TryParse reads the text using the current culture's date
                                ' formats.
                                If Date.TryParse(VarValueHold, bv) = True Then
                                    Try
                                        sRes = SaveVar_Real(VarName.Trim, bv)
                                    Catch ex As Exception
                                        sRes = ex.Message
                                    End Try
                                Else
                                    sRes = "The initial value could not be parsed into the variable type created."
                                End If
                            Case GlobalVariableTypes.t_Decimal
                                Dim bv As Decimal = Nothing
                                If Decimal.TryParse(VarValueHold, bv) = True Then
                                    Try
                                        sRes = SaveVar_Real(VarName.Trim, bv)
                                    Catch ex As Exception
                                        sRes = ex.Message
                                    End Try
                                Else
                                    sRes = "The initial value could not be parsed into the variable type created."
                                End If
                            Case GlobalVariableTypes.t_Double
                                Dim bv As Double = Nothing
                                If Double.TryParse(VarValueHold, bv) = True Then
                                    Try
                                        sRes = SaveVar_Real(VarName.Trim, bv)
                                    Catch ex As Exception
                                        sRes = ex.Message
                                    End Try
                                Else
                                    sRes = "The initial value could not be parsed into the variable type created."
                                End If
                            Case GlobalVariableTypes.t_Integer
                                Dim bv As Integer = Nothing
                                If Integer.TryParse(VarValueHold, bv) = True Then
                                    Try
                                        sRes = SaveVar_Real(VarName.Trim, bv)
                                    Catch ex As Exception
                                        sRes = ex.Message
                                    End Try
                                Else
                                    sRes = "The initial value could not be parsed into the variable type created."
                                End If
                            Case GlobalVariableTypes.t_Long
                                Dim bv As Long = Nothing
                                If Long.TryParse(VarValueHold, bv) = True Then
                                    Try
                                        sRes = SaveVar_Real(VarName.Trim, bv)
                                    Catch ex As Exception
                                        sRes = ex.Message
                                    End Try
                                Else
                                    sRes = "The initial value could not be parsed into the variable type created."
                                End If
                            Case GlobalVariableTypes.t_SByte
                                Dim bv As SByte = Nothing
                                If SByte.TryParse(VarValueHold, bv) = True Then
                                    Try
                                        sRes = SaveVar_Real(VarName.Trim, bv)
                                    Catch ex As Exception
                                        sRes = ex.Message
                                    End Try
                                Else
                                    sRes = "The initial value could not be parsed into the variable type created."
                                End If
                            Case GlobalVariableTypes.t_Short
                                Dim bv As Short = Nothing
                                If Short.TryParse(VarValueHold, bv) = True Then
                                    Try
                                        sRes = SaveVar_Real(VarName.Trim, bv)
                                    Catch ex As Exception
                                        sRes = ex.Message
                                    End Try
                                Else
                                    sRes = "The initial value could not be parsed into the variable type created."
                                End If
                            Case GlobalVariableTypes.t_Single
                                Dim bv As Single = Nothing
                                If Single.TryParse(VarValueHold, bv) = True Then
                                    Try
                                        sRes = SaveVar_Real(VarName.Trim, bv)
                                    Catch ex As Exception
                                        sRes = ex.Message
                                    End Try
                                Else
                                    sRes = "The initial value could not be parsed into the variable type created."
                                End If
                            ' Strings take the text as posted, so an empty value is saved as an
                            ' empty string.
                            Case GlobalVariableTypes.t_String
                                Try
                                    sRes = SaveVar_Real(VarName.Trim, VarValueHold)
                                Catch ex As Exception
                                    sRes = ex.Message
                                End Try
                            Case GlobalVariableTypes.t_UInteger
                                Dim bv As UInteger = Nothing
                                If UInteger.TryParse(VarValueHold, bv) = True Then
                                    Try
                                        sRes = SaveVar_Real(VarName.Trim, bv)
                                    Catch ex As Exception
                                        sRes = ex.Message
                                    End Try
                                Else
                                    sRes = "The initial value could not be parsed into the variable type created."
                                End If
                            Case GlobalVariableTypes.t_ULong
                                Dim bv As ULong = Nothing
                                If ULong.TryParse(VarValueHold, bv) = True Then
                                    Try
                                        sRes = SaveVar_Real(VarName.Trim, bv)
                                    Catch ex As Exception
                                        sRes = ex.Message
                                    End Try
                                Else
                                    sRes = "The initial value could not be parsed into the variable type created."
                                End If
                            Case GlobalVariableTypes.t_UShort
                                Dim bv As UShort = Nothing
                                If UShort.TryParse(VarValueHold, bv) = True Then
                                    Try
                                        sRes = SaveVar_Real(VarName.Trim, bv)
                                    Catch ex As Exception
                                        sRes = ex.Message
                                    End Try
                                Else
                                    sRes = "The initial value could not be parsed into the variable type created."
                                End If
                            ' t_Unknown, and t_Object which has no case of its own, leave sRes
                            ' empty. Only the first save stands and the message div is cleared.
                            Case GlobalVariableTypes.t_Unknown

                        End Select
                        If String.IsNullOrEmpty(sRes.Trim) = False Then
                            Dim errsend As String = ""
                            errsend &= "<b>" & HTML_StartFont("#FF0000") & sRes
                            errsend &= "</font></b><br>" & vbCrLf
                            divToUpdate.Add("Global_Var_Message", errsend)
                        Else
                            divToUpdate.Add("Global_Var_Message", "")
                        End If
                    Else
                        divToUpdate.Add("Global_Var_Message", "")
                    End If
                End If
            End If
        Catch ex As Exception
            ' An exception here is recorded only in sRes for the caller; this catch writes no div.
            sRes = "Global Variable Update Exception: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns the default value of the .NET type named by GVT, boxed as Object. That is 0 for
    ''' numbers, False for Boolean, Date.MinValue for dates, an empty string for String and a new
    ''' plain Object for t_Object. t_Unknown and any undefined value give Nothing, which
    ''' GlobalVarUpdate skips without saving.
    ''' </summary>
    Private Function CreateGlobalVariableObject(ByVal GVT As GlobalVariableTypes) As Object
        Select Case GVT
            Case GlobalVariableTypes.t_Boolean
                Dim bv As Boolean = Nothing
                Return bv
            Case GlobalVariableTypes.t_Byte
                Dim bv As Byte = Nothing
                Return bv
            Case GlobalVariableTypes.t_Date
                Dim bv As Date = Nothing
                Return bv
            Case GlobalVariableTypes.t_Decimal
                Dim bv As Decimal = Nothing
                Return bv
            Case GlobalVariableTypes.t_Double
                Dim bv As Double = Nothing
                Return bv
            Case GlobalVariableTypes.t_Integer
                Dim bv As Integer = Nothing
                Return bv
            Case GlobalVariableTypes.t_Long
                Dim bv As Long = Nothing
                Return bv
            Case GlobalVariableTypes.t_Object

                Return New Object
            Case GlobalVariableTypes.t_SByte
                Dim bv As SByte = Nothing
                Return bv
            Case GlobalVariableTypes.t_Short
                Dim bv As Short = Nothing
                Return bv
            Case GlobalVariableTypes.t_Single
                Dim bv As Single = Nothing
                Return bv
            Case GlobalVariableTypes.t_String
                ' String is the only type here given a non-Nothing default, so a new or cleared
                ' String variable holds an empty string.
                Dim bv As String = ""
                Return bv
            Case GlobalVariableTypes.t_UInteger
                Dim bv As UInteger = Nothing
                Return bv
            Case GlobalVariableTypes.t_ULong
                Dim bv As ULong = Nothing
                Return bv
            Case GlobalVariableTypes.t_UShort
                Dim bv As UShort = Nothing
                Return bv
            Case GlobalVariableTypes.t_Unknown
                Return Nothing
            Case Else
                Return Nothing
        End Select

    End Function

    Private Sub CheckUpdates()
        'Nop
    End Sub

#End Region

    ''' <summary>
    ''' Builds the full page. It resets the builder, sets the style flags, adds the header and title
    ''' bar, and applies the two access checks. It then lays out three message divs and one form
    ''' holding a jQuery tab set with the Timers, Counters and Global Variables content. The message
    ''' and tab div ids given here are the keys postBackProc writes through divToUpdate.
    ''' </summary>
    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String

        Dim instance As New Text.StringBuilder
        With Me

            Dim parts As Specialized.NameValueCollection = Nothing
            'This clears the objects on the page
            .reset()

            'Flag if this page uses a jquery datatable
            'for proper style inheritance
            'This must be set BEFORE Page_Style_Info is called.
            Me.UsesJqAll = False 'Covered by jq tabs

            'Flag to add styles to support jQuery tabs
            Me.UsesJqTabs = True

            'Flag to add scripts and styles to support jquery.timespan.js
            Me.UsesjqTimeSpanPicker = True

            'Start page building here
            .AddHeader(instance.ToString)

            ' The header was added from the still-empty builder, and a fresh builder now collects
            ' the body.
            instance = New Text.StringBuilder

            ' The title joins sOEMProduct with the page caption and shows the requesting user's
            ' name.
            instance.Append(.AddTitleBar(Global_Vars.sOEMProduct & " Global Variables, Timers, and Counters", state.UserName, False))

            'Start the page body material here 
            '(this is everything after the heading and menu bars)

            Dim AC1 As Integer = 1
            ' When CheckUserAccess returns True for the value in AC1, the body holds only a
            ' refusal line and the page is returned at once.
            If CheckUserAccess(AC1) Then instance.Append("<b>Web guests cannot access this page</b>") : .AddBody(instance.ToString) : Return .BuildPage

            Dim AC8 As Integer = 8
            ' For the value in AC8, the user is refused only if CheckUserPageAccess also denies
            ' PAGE_ACCESS_EVENTS for that user name.
            If CheckUserAccess(AC8) = True AndAlso CheckUserPageAccess(state.UserName, Users.ePAGE_ACCESS.PAGE_ACCESS_EVENTS) = False Then
                instance.Append("<b>User " & state.UserName & " does not have access to this page</b>")
                .AddBody(instance.ToString)
                Return .BuildPage
            End If

            'state holds info about the client that made the requeset 
            If queryString <> "" Then
                parts = HttpUtility.ParseQueryString(queryString)
                If parts Is Nothing = False Then
                    Dim sKey As String = ""
                    Dim sValue As String = ""
                    For index As Integer = 0 To parts.Count - 1
                        sKey = parts.GetKey(index)
                        If Not sKey Is Nothing Then
                            sValue = parts(sKey)
                        End If
                    Next
                End If
            End If

            'add javascript that is called on this page to refresh itself
            Me.RefreshIntervalMilliSeconds = 1000

            ' Adds the handler that posts 'action=updatetime' to this page, with the interval of
            ' 1000 ms set just above. postBackProc answers it by refreshing clocks, run status and
            ' counter values.
            instance.Append(.AddAjaxHandlerPost("action=updatetime", PageName))

            ' These empty divs receive error text from postBackProc under Global_Var_Message,
            ' Timer_Message and Counter_Message. An empty write clears them.
            instance.Append(DivStart("Global_Var_Message", "", False, False, "", "", PageName))
            instance.Append(DivEnd)

            instance.Append(DivStart("Timer_Message", "", False, False, "", "", PageName))
            instance.Append(DivEnd)

            instance.Append(DivStart("Counter_Message", "", False, False, "", "", PageName))
            instance.Append(DivEnd)

            ' All three tabs sit inside this one form. The Set To button is marked to submit the
            ' form so that its TimeSpan_ picker is posted with it.
            instance.Append(FormStart("GVar_Form", "GlobalVar_Name", "post"))
            instance.Append(HTML_StartTable(0, 0, 100, , "full_width_table"))
            instance.Append(HTML_StartRow)
            instance.Append(HTML_StartCell())

            ' Each tabDIVID below is the divToUpdate key that postBackProc uses to replace a whole
            ' tab after a change.
            Dim jtab As New jqTabs("gtimers", .PageName)
            Dim tb As clsJQuery.Tab

            tb = New clsJQuery.Tab
            tb.tabTitle = "Timers"
            tb.tabDIVID = "Slide_Timers_content"
            tb.tabContent = Content_Timers()
            jtab.tabs.Add(tb)


            tb = New clsJQuery.Tab
            tb.tabTitle = "Counters"
            tb.tabDIVID = "Slide_Counters_content"
            tb.tabContent = Content_Counters()
            jtab.tabs.Add(tb)

            tb = New clsJQuery.Tab
            tb.tabTitle = "Global Variables"
            tb.tabDIVID = "Slide_GlobalVars_content"
            tb.tabContent = Content_Global_Variables()
            jtab.tabs.Add(tb)

            instance.Append(jtab.Build)

            instance.Append("</td>")
            instance.Append("</tr>" & vbCrLf)
            instance.Append("</table>" & vbCrLf)

            instance.Append(FormEnd)

            .AddBody(instance.ToString)
            Return .BuildPage() 'finish off the web page and send it

        End With

    End Function

    ''' <summary>
    ''' Renders the Timers tab with one row per named timer. Each row holds the name, a RunStatus_
    ''' div (only while running), a CurrentTimer_ div with T_Clock(Now), the action buttons and a
    ''' Set To time picker, plus a delete button for stopped timers. Every per-timer id is a prefix
    ''' plus EncodeHex of the trimmed name, which postBackProc passes to DecodeHex. With no timers a
    ''' notice row is shown, and an exception returns a one-line message instead of the tab.
    ''' </summary>
    Friend Function Content_Timers() As String

        Dim instance As New Text.StringBuilder
        Dim TimerName As String = ""
        Dim Spawning As Boolean = False

        Try

            instance.Append(HTML_StartTable(0, 0, 100))

            instance.Append(HTML_StartRow)
            instance.Append(HTML_StartCell("tablecolumn", 4, HTML_Align.CENTER, True))
            instance.Append("Name")
            instance.Append("</td>")
            instance.Append(HTML_StartCell("tablecolumn", 2, HTML_Align.CENTER, True))
            instance.Append("State")
            instance.Append("</td>")
            instance.Append(HTML_StartCell("tablecolumn", 6, HTML_Align.CENTER, True))
            instance.Append("Value")
            instance.Append("</td>")
            instance.Append(HTML_StartCell("tablecolumn", 9, HTML_Align.CENTER, True))
            instance.Append("(Action)")
            instance.Append("</td>")
            instance.Append("</tr>" & vbCrLf)

            ' A Nothing EventManager and a TimerCount of zero both lead to the notice row.
            If EventManager Is Nothing = False AndAlso
                EventManager.TimerCount > 0 Then

                Dim TMRS() As clsTIMER = EventManager.GetTimers

                Dim rowc As Integer = 0
                For Each TMR In TMRS
                    If TMR Is Nothing = False Then
                        TimerName = TMR.TimerName
                        If TimerName Is Nothing = False AndAlso String.IsNullOrEmpty(TimerName.Trim) = False Then
                            instance.Append(HTML_StartRow)
                            instance.Append(HTML_StartCell("tablecell", 4, HTML_Align.LEFT, True))
                            ' The visible name is HTML-encoded, while ids use the EncodeHex form,
                            ' so names containing markup characters still display as typed.
                            instance.Append(HttpUtility.HtmlEncode(TMR.TimerName))
                            instance.Append("</td>")
                            instance.Append(HTML_StartCell("tablecell", 2, , False))
                            ' The RunStatus_ div is written only for a timer running at build
                            ' time. After a state change, it is the tab rebuild from TimerUpdated,
                            ' not the poll, that adds or removes this div.
                            If TMR.Running = True Then instance.Append(clsJQuery.DivStart("RunStatus_" & EncodeHex(TimerName.Trim), "", False, False, "", "", PageName)) : instance.Append("Running") : instance.Append(DivEnd)
                            instance.Append("</td>")
                            instance.Append(HTML_StartCell("tablecell", 6, , False))
                            instance.Append(clsJQuery.DivStart("CurrentTimer_" & EncodeHex(TimerName.Trim), "", False, False, "", "", PageName))
                            instance.Append(FormatTimeSpan(TMR.T_Clock(Now)))
                            instance.Append(DivEnd)
                            instance.Append("</td>")
                            instance.Append(HTML_StartCell("tablecell", 8, HTML_Align.LEFT, True, , , HTML_VertAlign.MIDDLE))

                            ' A running timer offers Stop, and a stopped one offers Resume and
                            ' Restart, so each row shows exactly one of these sets.
                            If TMR.Running = True Then
                                Spawning = True
                                Dim b As New clsJQuery.jqButton("Stop_" & EncodeHex(TimerName.Trim), "Stop", PageName, False)
                                instance.Append(b.Build)
                            Else
                                Dim b As New clsJQuery.jqButton("Resume_" & EncodeHex(TimerName.Trim), "Resume", PageName, False)
                                instance.Append(b.Build)
                                b = New clsJQuery.jqButton("Restart_" & EncodeHex(TimerName.Trim), "Restart", PageName, False)
                                instance.Append(b.Build)
                            End If
                            ' Reset is offered in both states and zeroes the clock at Now.
                            Dim c As New clsJQuery.jqButton("Reset_" & EncodeHex(TimerName.Trim), "Reset", PageName, False)
                            instance.Append(c.Build)

                            ' submitForm makes the button post the form, so the TimeSpan_ picker
                            ' beside it arrives in the same postback and the two can be paired by
                            ' name after the loop.
                            Dim d As New clsJQuery.jqButton("ResetTo_" & EncodeHex(TimerName.Trim), "Set To:", PageName, True)
                            d.submitForm = True
                            instance.Append(d.Build)

                            Dim jt As New jqTimeSpanPicker("TimeSpan_" & EncodeHex(TimerName.Trim), "", PageName, False)
                            ' The picker starts at the clock as of the last tab build, and the
                            ' poll does not change it. For a running timer, an unedited Set To
                            ' therefore moves the clock back to that value. Days and seconds are
                            ' shown so any TimeSpan can be entered.
                            jt.defaultTimeSpan = TMR.T_Clock(Now)
                            jt.showDays = True
                            jt.showSeconds = True
                            jt.submitForm = False
                            instance.Append(jt.Build)

                            instance.Append("</td>")
                            instance.Append(HTML_StartCell("tablecell", 8, HTML_Align.LEFT, True, , , HTML_VertAlign.MIDDLE))
                            ' Delete appears only for stopped timers and is disabled with a
                            ' tooltip when TimerInUse reports an event using it. postBackProc
                            ' still checks the result of TimerRemove.
                            If TMR.Running = False Then
                                Dim b As New clsJQuery.jqButton("DeleteTimer_" & EncodeHex(TimerName.Trim), "Delete", PageName, False)
                                If EventManager.TimerInUse(TimerName) Then
                                    b.enabled = False
                                    b.toolTip = "Timer is in use by an event and cannot be deleted"
                                End If
                                b.imagePathNormal = "/images/HomeSeer/ui/Delete.png"
                                b.imagePathPressed = "/images/HomeSeer/ui/Delete.png"

                                instance.Append(b.Build)
                            End If
                            instance.Append("</td>")

                            instance.Append("</tr>" & vbCrLf & vbCrLf)
                            rowc += 1
                        End If
                    End If
                Next
            Else

                instance.Append(HTML_StartRow)
                ' A single wide cell carries the notice when there is nothing to list.
                instance.Append(HTML_StartCell("", 20, HTML_Align.LEFT, True))
                instance.Append("<br>" & vbCrLf & vbCrLf)

                instance.Append("<b>" & vbCrLf)
                instance.Append(HTML_StartFont("#D58000") & vbCrLf)
                instance.Append("No Timers have been defined")
                instance.Append("</font>" & vbCrLf)
                instance.Append("</b>" & vbCrLf)
                instance.Append("<br>" & vbCrLf & vbCrLf)

                instance.Append("</td>")
                instance.Append("</tr>" & vbCrLf)
            End If

            instance.Append("</table>" & vbCrLf)
            instance.Append("<br>" & vbCrLf)

            ' TimerOverlay gets the same '101' literal that postBackProc strips from NewTimer
            ' keys.
            instance.Append(TimerOverlay("101",, PageName))



        Catch ex As Exception
            ' On an exception the tab shows only this message, not a partial table.
            Return "Exception generating Timers content: " & ex.Message
        End Try

        Return instance.ToString

    End Function

    ''' <summary>
    ''' Renders the Counters tab with one row per named counter: name, a CurrentCounter_ div with
    ''' the value, Increment, Decrement and Reset buttons, an Amount_ box and a Delete button. Ids
    ''' follow the same prefix plus EncodeHex scheme as the timers. With no counters a notice row is
    ''' shown, and an exception returns a one-line message instead of the tab.
    ''' </summary>
    Friend Function Content_Counters() As String

        Dim instance As New Text.StringBuilder
        Dim CounterName As String = ""

        Dim sht As Integer = 0

        Try

            instance.Append(HTML_StartTable(0, 0, 100))

            instance.Append(HTML_StartRow)
            instance.Append(HTML_StartCell("tablecolumn", 4, HTML_Align.CENTER, True))
            instance.Append("Name")
            instance.Append("</td>")
            instance.Append(HTML_StartCell("tablecolumn", 2, HTML_Align.CENTER, True))
            instance.Append("Value")
            instance.Append("</td>")
            instance.Append(HTML_StartCell("tablecolumn", 15, HTML_Align.CENTER, True))
            instance.Append("(Action)")
            instance.Append("</td>")
            instance.Append("</tr>" & vbCrLf)

            If EventManager Is Nothing = False AndAlso
                EventManager.CounterCount > 0 Then

                ' The interval and the updatetime handler are set here as well as in GetPage, but
                ' only when counters exist.
                RefreshIntervalMilliSeconds = 1000 'Scheduler will test again and re-render this page every 1 second
                instance.Append(Me.AddAjaxHandlerPost("action=updatetime", PageName))

                Dim CNTS() As clsCOUNTER = EventManager.GetCounters

                For Each CNT In CNTS
                    If CNT Is Nothing = False Then
                        CounterName = CNT.CounterName
                        If CounterName Is Nothing = False AndAlso String.IsNullOrEmpty(CounterName.Trim) = False Then

                            instance.Append(HTML_StartRow)
                            instance.Append(HTML_StartCell("tablecell", 4, HTML_Align.LEFT, True))
                            instance.Append(HttpUtility.HtmlEncode(CNT.CounterName))
                            instance.Append("</td>")
                            instance.Append(HTML_StartCell("tablecell", 2, HTML_Align.CENTER, False))
                            instance.Append(clsJQuery.DivStart("CurrentCounter_" & EncodeHex(CounterName.Trim), "", False, False, "", "", PageName))
                            ' This starting value matches what the poll later writes into the same
                            ' CurrentCounter_ div.
                            instance.Append(CNT.Value.ToString)
                            instance.Append(DivEnd)
                            instance.Append("</td>")

                            instance.Append(HTML_StartCell("tablecell", 14, HTML_Align.LEFT, True))

                            ' The three buttons differ only in prefix. The Amount_ box below is
                            ' the optional value postBackProc reads for all three.
                            Dim Inc As New clsJQuery.jqButton("Increment_" & EncodeHex(CounterName.Trim), "Increment", PageName, True)
                            instance.Append(Inc.Build)
                            Dim Dec As New clsJQuery.jqButton("Decrement_" & EncodeHex(CounterName.Trim), "Decrement", PageName, True)
                            instance.Append(Dec.Build)
                            Dim ResC As New clsJQuery.jqButton("ResetCTo_" & EncodeHex(CounterName.Trim), "Reset", PageName, True)
                            instance.Append(ResC.Build)
                            instance.Append("<br>" & vbCrLf)
                            ' This text states the defaults that apply when
                            ' Get_Counter_Action_Value returns False.
                            instance.Append("Increment and Decrement are by '1', and Reset is to '0', unless another value is entered here:")
                            ' The Amount_ id uses the same encoded name as the buttons, so
                            ' Get_Counter_Action_Value can match it to the clicked counter.
                            Dim txt As New clsJQuery.jqTextBox("Amount_" & EncodeHex(CounterName.Trim), "text", "", PageName, 5, False)
                            txt.dialogCaption = "Counter Value"
                            instance.Append(txt.Build)

                            instance.Append("</td>")

                            instance.Append(HTML_StartCell("tablecell", 14, HTML_Align.LEFT, True))

                            Dim del As New clsJQuery.jqButton("DeleteCounter_" & EncodeHex(CounterName.Trim), "Delete", PageName, True)
                            del.imagePathNormal = "/images/HomeSeer/ui/Delete.png"
                            del.imagePathPressed = "/images/HomeSeer/ui/Delete.png"
                            ' Unlike timers, every counter gets a Delete button, and only
                            ' CounterInUse disables it.
                            If EventManager.CounterInUse(CounterName) Then
                                del.enabled = False
                                del.toolTip = "Counter is in use by an event and cannot be deleted"
                            End If
                            instance.Append(del.Build)

                            instance.Append("</td>")

                            instance.Append("</tr>" & vbCrLf & vbCrLf)
                            sht = sht Xor 1
                        End If
                    End If
                Next
            Else

                instance.Append(HTML_StartRow)
                instance.Append(HTML_StartCell("", 20, HTML_Align.LEFT, True))
                instance.Append("<br>" & vbCrLf & vbCrLf)

                instance.Append("<b>" & vbCrLf)
                instance.Append(HTML_StartFont("#D58000") & vbCrLf)
                instance.Append("No Counters have been defined")
                instance.Append("</font>" & vbCrLf)
                instance.Append("</b>" & vbCrLf)
                instance.Append("<br>" & vbCrLf & vbCrLf)

                instance.Append("</td>")
                instance.Append("</tr>" & vbCrLf)
            End If

            instance.Append("</table>" & vbCrLf)
            instance.Append("<br>" & vbCrLf)

            ' CounterOverlay gets the same '101' literal that postBackProc strips from NewCounter
            ' keys.
            instance.Append(CounterOverlay("101",, PageName))

        Catch ex As Exception
            Return "Exception generating Counters content: " & ex.Message
        End Try


        Return instance.ToString


    End Function

    ''' <summary>
    ''' Builds the type drop list with id key plus '_GVType' and preselects the entry matching the
    ''' type of obj. The runtime type name of obj maps to a GlobalVariableTypes value: Nothing maps
    ''' to t_Object and any unlisted type to t_Unknown. A blank key becomes 'NewVar', which gives
    ''' the NewVar_GVType field that postBackProc reads.
    ''' </summary>
    Private Function GlobalVarTypeList_Selected(ByVal key As String, ByRef obj As Object, ByVal Disable As Boolean) As String
        If key Is Nothing Then key = ""
        If String.IsNullOrEmpty(key.Trim) Then key = "NewVar"
        Dim GVT As GlobalVariableTypes = GlobalVariableTypes.t_Unknown
        If obj Is Nothing Then
            GVT = GlobalVariableTypes.t_Object
        Else
            Select Case obj.GetType.Name
                Case "Boolean"
                    GVT = GlobalVariableTypes.t_Boolean
                Case "DateTime"
                    GVT = GlobalVariableTypes.t_Date
                Case "Object"
                    GVT = GlobalVariableTypes.t_Object
                Case "String"
                    GVT = GlobalVariableTypes.t_String
                Case "SByte"
                    GVT = GlobalVariableTypes.t_SByte
                Case "Byte"
                    GVT = GlobalVariableTypes.t_Byte
                Case "Int16"
                    GVT = GlobalVariableTypes.t_Short
                Case "UInt16"
                    GVT = GlobalVariableTypes.t_UShort
                Case "Int32"
                    GVT = GlobalVariableTypes.t_Integer
                Case "UInt32"
                    GVT = GlobalVariableTypes.t_UInteger
                Case "Int64"
                    GVT = GlobalVariableTypes.t_Long
                Case "UInt64"
                    GVT = GlobalVariableTypes.t_ULong
                Case "Single"
                    GVT = GlobalVariableTypes.t_Single
                Case "Double"
                    GVT = GlobalVariableTypes.t_Double
                Case "Decimal"
                    GVT = GlobalVariableTypes.t_Decimal
                Case Else
                    GVT = GlobalVariableTypes.t_Unknown
            End Select
        End If

        Dim p() As Pair = GlobalVariableTypesList()
        ' A missing or empty type list yields a text message in place of the control.
        If p Is Nothing Then Return "Error generating list"
        If p.Count < 1 Then Return "Error generating list"

        Dim add_list_GV As New clsJQuery.jqDropList(key & "_GVType", Me.PageName, False)
        ' With autoPostBack off, choosing a type sends nothing by itself; the choice travels with
        ' a later post such as Add.
        add_list_GV.autoPostBack = False
        add_list_GV.style = "width: 200px"

        Dim sel As Boolean = False
        For Each pr As Pair In p
            sel = False
            ' Val reads each option value as a number for the comparison. Example: obj = 5 (Int32)
            ' maps to t_Integer, and the option whose value equals CInt(t_Integer) is marked
            ' selected.
            If CInt(Val(pr.Value)) = CInt(GVT) Then sel = True
            add_list_GV.AddItem(pr.Name, pr.Value, sel)
        Next

        If Disable = True Then add_list_GV.enabled = False

        Return add_list_GV.Build

    End Function

    ''' <summary>
    ''' Renders the Global Variables tab with one row per key in GlobalSysVariables: name, type
    ''' name, value and action buttons. Editable types get a Value_ text box plus Update and Clear
    ''' buttons, while every row gets Delete. A last row holds the add form. Ids use the name with
    ''' spaces turned into '___' and then HTML-encoded, which postBackProc reverses. An exception
    ''' returns a one-line message instead of the tab.
    ''' </summary>
    Private Function Content_Global_Variables() As String

        Dim instance As New Text.StringBuilder
        Dim o As Object = Nothing
        Dim temp As String = ""
        Dim sht As Integer = 0

        Try

            instance.Append(HTML_StartTable(0, 0, 100))

            instance.Append(HTML_StartRow)
            instance.Append(HTML_StartCell("tablecolumn", 4, HTML_Align.CENTER, True))
            instance.Append("Name")
            instance.Append("</td>")
            instance.Append(HTML_StartCell("tablecolumn", 4, HTML_Align.CENTER, True))
            instance.Append("Type")
            instance.Append("</td>")
            instance.Append(HTML_StartCell("tablecolumn", 10, HTML_Align.CENTER, True))
            instance.Append("Value")
            instance.Append("</td>")
            instance.Append(HTML_StartCell("tablecolumn", 2, HTML_Align.CENTER, True))
            instance.Append("(Action)")
            instance.Append("</td>")
            instance.Append("</tr>" & vbCrLf)

            If _
                GlobalSysVariables Is Nothing = False AndAlso
                GlobalSysVariables.Count > 0 Then

                Dim varGVT As GlobalVariableTypes = GlobalVariableTypes.t_Unknown
                Dim varName As String = ""
                Dim disableUp As Boolean = False

                ' GlobalSysVariables is read by index with GetKey and GetByIndex, so rows follow
                ' the collection's own key order.
                For i As Integer = 0 To GlobalSysVariables.Count - 1
                    temp = GlobalSysVariables.GetKey(i).ToString
                    If temp Is Nothing = False AndAlso
                        String.IsNullOrEmpty(temp.Trim) = False Then

                        ' varName keeps the raw key for display, while temp becomes the id form.
                        ' Example: 'Tank Level' gives 'Tank___Level', which postBackProc turns
                        ' back into 'Tank Level'.
                        varName = temp
                        temp = Replace(temp, " ", "___")
                        temp = HttpUtility.HtmlEncode(temp)

                        o = GlobalSysVariables.GetByIndex(i)


                        instance.Append(HTML_StartRow)
                        instance.Append(HTML_StartCell("tablecell", 4, HTML_Align.LEFT, True))
                        instance.Append(HttpUtility.HtmlEncode(varName))
                        instance.Append("</td>")
                        instance.Append(HTML_StartCell("tablecell", 4, HTML_Align.CENTER, True))

                        ' A Nothing value cannot report a type, so the Type column shows fixed
                        ' text.
                        If o Is Nothing Then
                            instance.Append("NOTHING (Cannot Be Determined)")
                        Else
                            instance.Append(GlobalVariableTypeName(o))
                        End If

                        instance.Append("</td>")
                        instance.Append(HTML_StartCell("tablecell", 10, , False))

                        disableUp = False

                        ' A Nothing value also gets no Update or Clear button, only Delete.
                        If o Is Nothing = True Then
                            instance.Append("NOTHING (Not Set)")
                            disableUp = True
                        Else
                            ' GlobalVariableType decides whether the value can be edited. Object
                            ' and unknown types are shown as text without Update or Clear. The
                            ' listed value types and String get an editable Value_ box.
                            varGVT = GlobalVariableType(o)
                            'We cannot create a textbox for variable types that are not simply editable by textbox
                            Select Case varGVT
                                Case GlobalVariableTypes.t_Object
                                    instance.Append(o.ToString)
                                    disableUp = True 'No way to edit

                                Case GlobalVariableTypes.t_Boolean, GlobalVariableTypes.t_Date,
                                    GlobalVariableTypes.t_Byte,
                                    GlobalVariableTypes.t_SByte,
                                    GlobalVariableTypes.t_Short, GlobalVariableTypes.t_UShort,
                                    GlobalVariableTypes.t_Decimal, GlobalVariableTypes.t_Double, GlobalVariableTypes.t_Single,
                                    GlobalVariableTypes.t_UInteger, GlobalVariableTypes.t_ULong, GlobalVariableTypes.t_Long,
                                    GlobalVariableTypes.t_Integer, GlobalVariableTypes.t_String

                                    ' The box id is 'Value_' plus the encoded name, and it starts
                                    ' with the value's ToString text. postBackProc stores what is
                                    ' posted here in valueVars for the Update step.
                                    Dim txt As New clsJQuery.jqTextBox("Value_" & temp.Trim, "text", o.ToString, Me.PageName, 30, False)
                                    txt.editable = True

                                    instance.Append(txt.Build)

                                Case GlobalVariableTypes.t_Unknown
                                    Try
                                        ' ToString on an unknown type may throw, and the fallback
                                        ' text keeps the row intact.
                                        instance.Append(o.ToString)
                                    Catch ex As Exception
                                        instance.Append("Type Unknown, Value Not Displayed")
                                    End Try
                                    disableUp = True 'No way to edit
                            End Select
                        End If


                        instance.Append("</td>")
                        instance.Append(HTML_StartCell("tablecell", 2, HTML_Align.CENTER, True))

                        ' Update and Clear appear only for editable values, while Delete is added
                        ' for every row.
                        If disableUp = False Then
                            Dim b1 As New clsJQuery.jqButton("Update_" & temp.Trim, "Update", Me.PageName, True)

                            instance.Append(b1.Build)
                        End If

                        Dim b2 As New clsJQuery.jqButton("Delete_" & temp.Trim, "Delete", Me.PageName, True)

                        instance.Append(b2.Build)

                        If disableUp = False Then
                            Dim b3 As New clsJQuery.jqButton("Clear_" & temp.Trim, "Clear", Me.PageName, True)

                            instance.Append(b3.Build)
                        End If

                        instance.Append("</td>")
                        instance.Append("</tr>" & vbCrLf & vbCrLf)

                        sht = sht Xor 1

                    End If
                Next
            Else
                instance.Append(HTML_StartRow)
                instance.Append(HTML_StartCell("tablecell", 20, HTML_Align.LEFT, True))
                instance.Append("<br>" & vbCrLf & vbCrLf)
                instance.Append("<b>" & vbCrLf)
                instance.Append(HTML_StartFont("#D58000") & vbCrLf)
                instance.Append("No global variables have been defined")
                instance.Append("</font>" & vbCrLf)
                instance.Append("</b>" & vbCrLf)
                instance.Append("<br>" & vbCrLf & vbCrLf)

                instance.Append("</td>")
                instance.Append("</tr>" & vbCrLf)
            End If

            instance.Append(HTML_StartRow)
            instance.Append(HTML_StartCell("tablecell", 4, HTML_Align.LEFT, True))

            ' The last row is the add form. Its field ids are NewVar, NewVar_GVType (from
            ' GlobalVarTypeList_Selected with a blank key) and NewVar_Value, the names
            ' postBackProc collects before running Add.
            Dim NewV As New clsJQuery.jqTextBox("NewVar", "text", "", Me.PageName, 10, False)
            NewV.dialogCaption = "Variable Name"
            NewV.editable = False
            instance.Append("New Variable - enter a name: " & NewV.Build)

            instance.Append("</td>")
            instance.Append(HTML_StartCell("tablecell", 4, HTML_Align.CENTER, True))

            ' Passing Nothing preselects t_Object in the type list.
            instance.Append(GlobalVarTypeList_Selected("", Nothing, False))

            instance.Append("</td>")
            instance.Append(HTML_StartCell("tablecell", 10, , False))

            Dim NewVV As New clsJQuery.jqTextBox("NewVar_Value", "text", "", Me.PageName, 30, False)
            NewVV.dialogCaption = "Initial Value"
            NewVV.editable = False
            instance.Append("Initial Value: " & NewVV.Build)

            instance.Append("</td>")
            instance.Append(HTML_StartCell("tablecell", 2, HTML_Align.CENTER, True))

            ' The id 'NewVar_Add' is the 'id' value that sets newVar in postBackProc.
            Dim b As New clsJQuery.jqButton("NewVar_Add", "Add", Me.PageName, True)

            instance.Append(b.Build)

            instance.Append("</td>")
            instance.Append("</tr>" & vbCrLf & vbCrLf)

            sht = sht Xor 1

            instance.Append("</table>" & vbCrLf)
            instance.Append("*Note that global variables are not saved through system restarts, they are typically created by scripts.")

        Catch ex As Exception
            ' On an exception the tab shows only this message, not a partial table.
            Return "Exception generating Global Variables content: " & ex.Message
        End Try

        Return instance.ToString

    End Function

End Class
