' Builds and interprets the plug-in's custom action and trigger screens for Z-Wave thermostats.
' The screens are tab-separated row descriptions: the UI builders (ActionUI, TriggerUI) list the
' thermostats in gStatColl and the choices each one supports. The user's selections come back as
' strings split on Chr(2), where field 2 holds the thermostat name and later fields hold the
' chosen action or trigger values. TriggerAction hands a finished action string to the matching
' thermostat. ActionUIFormat, TriggerUIFormat and ValidateTriggerUI read the same field positions,
' so the row order in the builders and the indexes in the readers must stay in step.
Imports Scheduler.Scheduler
Imports SKCLNET
Imports System.Text
Imports System.Web
Imports ZWave_Company

Namespace HSPI_ZWAVETHERM
<Serializable()> Public Class ActionTrigger
    Inherits MarshalByRefObject


    ''' <summary>
    ''' Indicates if this action trigger plug-in supports an action UI.
    ''' </summary>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Public Function SupportsActionUI() As Boolean
        ' Always True, so the host asks ActionUI for the custom action screen.
        Return True
    End Function

    ''' <summary>
    ''' Builds the custom UI string for the given action.
    ''' </summary>
    ''' <param name="action_str">String which contains previous inputs</param>
    ''' <returns>The action string</returns>
    ''' <remarks></remarks>
    Public Function ActionUI(ByVal action_str As String) As String
        ' Each UI row is "1", tab, sPID, tab, a label, then tab-separated choices, and rows are
        ' joined by a line break plus two tabs. Detail rows are added only after the string comes
        ' back with a thermostat and an action type chosen.
        Dim ThisStr() As String
        Dim sReturn As String
        Dim sPID As String
        Dim St As Thermostat
        Dim i As Integer

        St = Nothing


        ' Previous selections come back as Chr(2)-separated fields: field 2 is the thermostat name
        ' and field 3 the action type.
        ThisStr = Split(action_str, Chr(2))
        sReturn = ""
        Try


            sPID = "0"
            ' A single space is the first thermostat choice, so an untouched list returns no real
            ' name. gStatColl is read by index from 1 to gStats here.
            sReturn = "ZWave Thermostats Actions" & vbTab & 1 & vbTab & sPID & vbTab & "Select Thermostat:" & vbTab & " "
            For i = 1 To gStats
                sReturn = sReturn & vbTab & gStatColl(i).Name
            Next i
            ' These three action names are the keys matched by the Select Case below and by
            ' ActionUIFormat, so renaming one here means renaming it in both places.
            sReturn = sReturn & vbCrLf & vbTab & vbTab & 1 & vbTab & sPID & vbTab & "Thermostat Actions:" & vbTab & "Set Mode" & vbTab & "Set Fan Mode" & vbTab & "Set Setpoint" & vbCrLf & vbTab & vbTab
            ' On the first call the string is empty, or has three or fewer fields, so only the
            ' thermostat and action rows are returned. After "Check Changes" the action type in
            ' field 3 selects which detail rows to add.
            If action_str <> "" And ThisStr.Length > 3 Then

                ' Finds the first thermostat whose name equals field 2. If none matches, St stays
                ' Nothing and each branch adds the "You Must Select a Thermostat" row instead of
                ' choices.
                For Each S As Thermostat In gStatColl
                    If S.Name = ThisStr(2) Then
                        St = S
                        Exit For
                    End If
                Next

                'Select action type from list
                Select Case (ThisStr(3))
                    Case "Set Mode"
                        ' Only modes the chosen thermostat reports through ModeSupported are
                        ' listed, in a fixed order, and their text comes from GetModeString.
                        sReturn = sReturn & vbCrLf & vbTab & vbTab & 1 & vbTab & sPID & vbTab & "Select Mode"

                        If Not St Is Nothing Then
                            If St.ModeSupported(Thermostat.TM.Off) Then
                                sReturn = sReturn & vbTab & GetModeString(Thermostat.TM.Off)
                            End If
                            If St.ModeSupported(Thermostat.TM.Heat) Then
                                sReturn = sReturn & vbTab & GetModeString(Thermostat.TM.Heat)
                            End If
                            If St.ModeSupported(Thermostat.TM.Cool) Then
                                sReturn = sReturn & vbTab & GetModeString(Thermostat.TM.Cool)
                            End If
                            If St.ModeSupported(Thermostat.TM.Auto) Then
                                sReturn = sReturn & vbTab & GetModeString(Thermostat.TM.Auto)
                            End If
                            If St.ModeSupported(Thermostat.TM.Aux) Then
                                sReturn = sReturn & vbTab & GetModeString(Thermostat.TM.Aux)
                            End If
                            If St.ModeSupported(Thermostat.TM.ResumeOperation) Then
                                sReturn = sReturn & vbTab & GetModeString(Thermostat.TM.ResumeOperation)
                            End If
                            If St.ModeSupported(Thermostat.TM.FanOnly) Then
                                sReturn = sReturn & vbTab & GetModeString(Thermostat.TM.FanOnly)
                            End If
                            If St.ModeSupported(Thermostat.TM.Furnace) Then
                                sReturn = sReturn & vbTab & GetModeString(Thermostat.TM.Furnace)
                            End If
                            If St.ModeSupported(Thermostat.TM.DryAir) Then
                                sReturn = sReturn & vbTab & GetModeString(Thermostat.TM.DryAir)
                            End If
                            If St.ModeSupported(Thermostat.TM.MoistAir) Then
                                sReturn = sReturn & vbTab & GetModeString(Thermostat.TM.MoistAir)
                            End If
                            If St.ModeSupported(Thermostat.TM.AutoChangeover) Then
                                sReturn = sReturn & vbTab & GetModeString(Thermostat.TM.AutoChangeover)
                            End If
                            If St.ModeSupported(Thermostat.TM.EnergySaveHeat) Then
                                sReturn = sReturn & vbTab & GetModeString(Thermostat.TM.EnergySaveHeat)
                            End If
                            If St.ModeSupported(Thermostat.TM.EnergySaveCool) Then
                                sReturn = sReturn & vbTab & GetModeString(Thermostat.TM.EnergySaveCool)
                            End If
                            If St.ModeSupported(Thermostat.TM.Away) Then
                                sReturn = sReturn & vbTab & GetModeString(Thermostat.TM.Away)
                            End If
                            sReturn = sReturn & vbCrLf & vbTab & vbTab
                        Else
                            sReturn = sReturn & vbTab & "You Must Select a Thermostat, then click 'Check Changes' to continue." & vbCrLf & vbTab & vbTab
                        End If


                    Case "Set Fan Mode"
                        sReturn = sReturn & vbCrLf & vbTab & vbTab & 1 & vbTab & sPID & vbTab & "Select Fan Mode"

                        If Not St Is Nothing Then
                            ' Fan support is checked by index 0 to 3, and each index is paired
                            ' with the TMF value whose text is shown, so this index order must
                            ' match the TMF order used here.
                            If St.FanModeSupported(0) Then
                                sReturn = sReturn & vbTab & GetFanModeString(Thermostat.TMF.Auto)
                            End If
                            If St.FanModeSupported(1) Then
                                sReturn = sReturn & vbTab & GetFanModeString(Thermostat.TMF.FanOn)
                            End If
                            If St.FanModeSupported(2) Then
                                sReturn = sReturn & vbTab & GetFanModeString(Thermostat.TMF.AutoHigh)
                            End If
                            If St.FanModeSupported(3) Then
                                sReturn = sReturn & vbTab & GetFanModeString(Thermostat.TMF.OnHigh)
                            End If
                            sReturn = sReturn & vbCrLf & vbTab & vbTab
                        Else
                            sReturn = sReturn & vbTab & "You Must Select a Thermostat, then click 'Check Changes' to continue." & vbCrLf & vbTab & vbTab
                        End If


                    Case "Set Setpoint"
                        sReturn = sReturn & vbCrLf & vbTab & vbTab & 1 & vbTab & sPID & vbTab & "Setpoint:"

                        If Not St Is Nothing Then
                            ' Setpoint types share the 0–13 numbering with modes: SetSupported(i)
                            ' and GetModeString(i) take the same index, so each supported setpoint
                            ' is labelled with the matching mode name.
                            For i = 0 To 13
                                If St.SetSupported(i) Then
                                    sReturn = sReturn & vbTab & GetModeString(i)
                                End If
                            Next
                            sReturn = sReturn & vbCrLf & vbTab & vbTab

                            sReturn = sReturn & vbCrLf & vbTab & vbTab & 1 & vbTab & sPID & vbTab & "Value:"
                            ' The Celsius range is used when the thermostat scale is C or the
                            ' global Fahrenheit flag is off, so an F thermostat still gets Celsius
                            ' values if the global flag is False. The bounds are inclusive: a
                            ' range of 10 to 30 gives 21 choices.
                            If St.Scale = Thermostat.TS.C Or gGlobalTempScaleF = False Then
                                For i = gAbsMinTempC To gAbsMaxTempC
                                    sReturn = sReturn & vbTab & i.ToString
                                Next
                                sReturn = sReturn & vbCrLf & vbTab & vbTab

                            Else
                                For i = gAbsMinTempF To gAbsMaxTempF
                                    sReturn = sReturn & vbTab & i.ToString
                                Next
                                sReturn = sReturn & vbCrLf & vbTab & vbTab
                            End If
                        Else
                            sReturn = sReturn & vbTab & "You Must Select a Thermostat, then click 'Check Changes' to continue." & vbCrLf & vbTab & vbTab

                        End If
                End Select


            End If

            ' The final row (type 5) always holds the instruction text and ends with a bare vbCr.
            sReturn = sReturn & vbCrLf & vbTab & 5 & vbTab & sPID & vbTab & "<b>Select an action from the first drop down, then click 'Check Changes' to display additional options</b>" & vbTab & vbCr
        Catch ex As Exception
            ' On an exception the error is logged and whatever part of sReturn was already built
            ' is still returned.
            hsiface.WriteLog("ZWave Thermostats", "Error building action: " & ex.Message)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Triggers the given action.
    ''' </summary>
    ''' <param name="actionstr">The action to trigger</param>
    ''' <remarks></remarks>
    Public Sub TriggerAction(ByVal actionstr As String)
        Dim Params() As String
        Dim St As Thermostat
        Try
            ' Field 2 of the action string is the thermostat name. The whole, unparsed string is
            ' passed to the thermostat, which reads its own action fields.
            Params = Split(actionstr, Chr(2))
            If actionstr <> "" Then


                ' The loop has no Exit For, so every thermostat with that name gets the action. If
                ' no name matches, nothing happens and no error is logged.
                For Each St In gStatColl
                    If St.Name = Params(2) Then
                        St.TriggerAction(actionstr)
                    End If
                Next

            End If
        Catch ex As Exception
            hsiface.WriteLog("ZWave Thermostats", "Error executing action: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns an html formatted description of this action
    ''' </summary>
    ''' <param name="action">The full action string</param>
    ''' <returns>The HTML description</returns>
    ''' <remarks></remarks>
    Public Function ActionUIFormat(ByVal action As String) As String
        Dim s() As String
        Try
            ' Fields used here: 2 is the thermostat, 3 the action type, 4 the chosen mode, fan
            ' mode or setpoint type, and 5 the setpoint value. For example, Den / Set Setpoint /
            ' Heat / 70 gives "<b>Den: </b><br>Set Setpoint: Heat to 70".
            s = Split(action, Chr(2))
            ActionUIFormat = ""

            ' Strings with fewer than four fields, or with an empty or "No Action" type, give an
            ' empty description. A type whose value fields have not yet arrived gives only the
            ' bold thermostat name.
            If s.Length > 3 Then

                If s(3) <> "" And s(3) <> "No Action" Then


                    ActionUIFormat = "<b>" & s(2) & ": </b><br>"
                    Select Case (s(3))
                        Case "Set Mode"
                            If s.Length > 4 Then
                                ActionUIFormat = ActionUIFormat & s(3) & ": " & s(4)
                            End If

                        Case "Set Fan Mode"
                            If s.Length > 4 Then
                                ActionUIFormat = ActionUIFormat & s(3) & ": " & s(4)
                            End If

                        Case "Set Setpoint"
                            If s.Length > 5 Then
                                ActionUIFormat = ActionUIFormat & s(3) & ": " & s(4) & " to " & s(5)
                            End If

                    End Select
                End If

            End If

        Catch ex As Exception
            hsiface.WriteLog("ZWave Thermostats", "Error In ActionUIFormat, " & ex.Message)
            ' The error text is returned as the description, so the UI shows it instead of a
            ' blank.
            ActionUIFormat = "Error In ActionUIFormat, " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Validates the given action.  This function is not required and can return ""
    ''' </summary>
    ''' <param name="actionstr">The full action string</param>
    ''' <returns>An error message of "" if no error</returns>
    ''' <remarks></remarks>
    Public Function ValidateActionUI(ByVal actionstr As String) As String

        ' Action strings are not validated: any action is accepted.
        Return ""
    End Function


    ''' <summary>
    ''' Validates the given trigger.  This function is not required and can return ""
    ''' </summary>
    ''' <param name="trigstr">The full trigger string</param>
    ''' <returns>An error message of "" if no error</returns>
    ''' <remarks></remarks>
    Public Function ValidateTriggerUI(ByVal trigstr As String) As String
        Dim index As Integer
        Dim parts() As String


        ' These guards reject a missing or blank string, or one without any Chr(2) separator,
        ' before the fields are indexed.
        If trigstr Is Nothing Then Return "Invalid trigger string passed to ValidateTriggerUI"
        If trigstr.Trim = "" Then Return "Invalid trigger string passed to ValidateTriggerUI"
        If InStr(trigstr, Chr(2)) = 0 Then Return "Invalid trigger string passed to ValidateTriggerUI"

        parts = Split(trigstr, Chr(2))
        If UBound(parts) < 2 Then Return "Invalid trigger string passed to ValidateTriggerUI"

        'Check to see if there is already a value selected
        If parts(3) <> "" Then
            For index = 4 To parts.Length - 1
                'Only one value can be selected, 
                If parts(index) <> "" Then
                    If parts(index) <> " " Then Return "Error, please select only one trigger value"
                End If
            Next
        ElseIf parts(4) <> "" Then
            For index = 5 To parts.Length - 1
                'Only one value can be selected, 
                If parts(index) <> "" Then
                    If parts(index) <> " " Then Return "Error, please select only one trigger value"
                End If
            Next
        ElseIf parts(5) <> "" Then
            For index = 6 To parts.Length - 1
                'Only one value can be selected, 
                If parts(index) <> "" Then
                    If parts(index) <> " " Then Return "Error, please select only one trigger value"
                End If
            Next
        ElseIf parts(6) <> "" Then
            For index = 7 To parts.Length - 1
                'Only one value can be selected, 
                If parts(index) <> "" Then
                    If parts(index) <> " " Then Return "Error, please select only one trigger value"
                End If
            Next
        ElseIf parts(7) <> "" Then
            ' For a setpoint trigger, fields 8 (comparison) and 9 (value) belong to the same
            ' trigger, so the one-value check starts at 10 and then requires both to be filled.
            For index = 10 To parts.Length - 1
                'Only one value can be selected, 
                If parts(index) = "" Or parts(index) = " " Then

                Else
                    Return "Error, please select only one trigger value"
                End If
            Next
            If parts(8) = "" Or parts(8) = " " Then Return "Error, please select a SetPoint Change"
            If parts(9) = "" Or parts(9) = " " Then Return "Error, please select a SetPoint Value"

        ElseIf parts(10) <> "" Then
            ' For a temperature trigger, field 10 is the comparison and field 11 the value, and
            ' the value must be filled.
            If parts(11) = "" Or parts(11) = " " Then Return "Error, please select a Temperature Value"
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Indicates if this trigger plug-in supports a custom UI for triggers.
    ''' </summary>
    ''' <returns>True/False</returns>
    ''' <remarks></remarks>
    Public Function SupportsTriggerUI() As Boolean
        ' Always True, so the host asks TriggerUI for the custom trigger screen.
        Return True
    End Function


    ''' <summary>
    ''' Returns the custom UI string for a given trigger.
    ''' </summary>
    ''' <param name="trig_str">String from the calling UI that load with any previous selections and appends them
    '''</param>
    ''' <returns>The custom trigger UI string</returns>
    ''' <remarks></remarks>
    Public Function TriggerUI(ByVal trig_str As String) As String
        Dim sReturn As String
        Dim sPID As String
        Dim i As Integer
        Dim sSetPoint As String
        Dim j As Integer


        sPID = "0"
        Try
            ' Rows here are separated by vbCr plus two tabs. The thermostat list starts with "Any
            ' Thermostat", and the selected name comes back in field 2.
            sReturn = "ZWave Thermostats Trigger" & vbTab & 1 & vbTab & sPID & vbTab & "<br><b>Select ZWave Thermostats Trigger:</b><br>You must select a thermostat and a trigger below.  Any Specific data that is required can be input there.<br><br><b>Thermostat</b>" & vbTab & "Any Thermostat"


            For i = 1 To gStats
                ' Thermostats with an empty name are left out of the list.
                If gStatColl(i).Name <> "" Then
                    sReturn = sReturn & vbTab & gStatColl(i).name
                End If
            Next i
            sReturn = sReturn & vbCr & vbTab & vbTab

            Dim ValueRange As New Text.StringBuilder
            'Mode
            For index As Integer = 0 To 13
                ValueRange.Append(vbTab & GetModeString(index))
            Next
            ' Each dropdown starts with an empty choice, so an untouched row returns an empty
            ' field, which ValidateTriggerUI and TriggerUIFormat treat as unused. "Changed to any"
            ' is a real choice and fills the field.
            sReturn &= 1 & vbTab & sPID & vbTab & "<br><b>Select an option from the Triggers Below:</b><br>Mode:" & vbTab & vbTab & "Changed to any" & ValueRange.ToString & vbCr & vbTab & vbTab


            'Mode (Operating)
            ValueRange.Length = 0
            For index As Integer = 0 To 6
                ValueRange.Append(vbTab & GetModeOperatingString(index))
            Next
            sReturn &= 1 & vbTab & sPID & vbTab & "<br>Mode(Operating):" & vbTab & vbTab & "Changed to any" & ValueRange.ToString & vbCr & vbTab & vbTab


            'Fan 
            ValueRange.Length = 0
            For index As Integer = 0 To 3
                ValueRange.Append(vbTab & GetFanModeString(index))
            Next
            sReturn &= 1 & vbTab & sPID & vbTab & "<br>Fan:" & vbTab & vbTab & "Changed to any" & ValueRange.ToString & vbCr & vbTab & vbTab


            'Fan (Operating) 
            ValueRange.Length = 0
            For index As Integer = 0 To 2
                ValueRange.Append(vbTab & GetFanModeOperatingString(index))
            Next
            sReturn &= 1 & vbTab & sPID & vbTab & "<br>Fan(Operating):" & vbTab & vbTab & "Changed to any" & ValueRange.ToString & vbCr & vbTab & vbTab


            'SetPoint
            ValueRange.Length = 0

            ' Setpoint names are gathered for every index up to the number of names in the TM
            ' enum. Indexes where GetSPModeString returns an empty or null string are skipped.
            For j = 0 To [Enum].GetNames(GetType(Thermostat.TM)).Length - 1
                sSetPoint = GetSPModeString(j)
                If Not String.IsNullOrEmpty(sSetPoint) Then
                    ValueRange.Append(vbTab & sSetPoint)
                End If
            Next

            sReturn &= 1 & vbTab & sPID & vbTab & "<br>Setpoint:" & vbTab & ValueRange.ToString & vbCr & vbTab & vbTab

            ' This unlabelled row holds the setpoint comparison (field 8). The row after it, type
            ' 2 with "\W=2", holds the setpoint value (field 9) and defaults to a single space.
            sReturn &= 1 & vbTab & sPID & vbTab & vbTab & vbTab & "Changed to        " & vbTab & "Greater Than" & vbTab & "Less Than" & vbCr
            sReturn &= vbTab & vbTab & 2 & vbTab & sPID & "\W=2" & vbTab & vbTab & " " & vbCr & vbTab & vbTab



            'Temperature
            sReturn &= 1 & vbTab & sPID & vbTab & "<br>Temperature:" & vbTab & vbTab & "Changed to" & vbTab & "Greater Than" & vbTab & "Less Than" & vbTab & "Increases" & vbTab & "Decreases" & vbCr
            ' The temperature comparison becomes field 10, and this type 2 value row becomes field
            ' 11, again defaulting to a single space.
            sReturn &= vbTab & vbTab & 2 & vbTab & sPID & "\W=2" & vbTab & vbTab & " " & vbCr & vbTab & vbTab

        Catch ex As Exception
            hsiface.WriteLog("ZWave Thermostats", "Error in TriggerUI, " & ex.Message)
            ' On an exception the error text is returned in place of the screen description, after
            ' it is logged.
            sReturn = "Error in TriggerUI, " & ex.Message
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Returns an html formatted description of this trigger
    ''' </summary>
    ''' <param name="trig">The full trigger string</param>
    ''' <returns>The HTML description</returns>
    ''' <remarks></remarks>
    Public Function TriggerUIFormat(ByVal trig As String) As String
        Dim index As Integer
        Dim sAction As String = ""
        Dim sTriggerInfo As String
        Dim s() As String


        Try
            s = Split(trig, Chr(2))
            ' The first field from 3 to 10 that is neither empty nor a single space ends the loop,
            ' and its position selects the wording. Setpoint text joins fields 7 to 9 and
            ' temperature text joins fields 10 and 11. For example, Den with field 10 "Greater
            ' Than" and field 11 "75" gives "ZWave Thermostats Trigger<br>Thermostat:
            ' Den<br>Temperature Greater Than 75".
            For index = 3 To 10
                If s(index) <> "" And s(index) <> " " Then
                    Select Case (index)
                        Case 3
                            sAction = "Mode Changed to " & s(3)

                        Case 4
                            sAction = "Mode(Operating) Changed to " & s(4)


                        Case 5
                            sAction = "Fan Changed to " & s(5)


                        Case 6
                            sAction = "Fan(Operating) Changed to " & s(6)

                        Case 7
                            sAction = s(7) & " Setpoint " & s(8) & " " & s(9)

                        Case 10
                            sAction = "Temperature " & s(10) & " " & s(11)

                    End Select
                    Exit For
                End If
            Next

            ' If every field from 3 to 10 is blank, sAction stays "" and only the trigger title
            ' and thermostat line are returned.
            sTriggerInfo = "ZWave Thermostats Trigger" & "<br>Thermostat: " & s(2) & "<br>" & sAction

        Catch ex As Exception
            hsiface.WriteLog("ZWave Thermostats", "Error in TriggerUI Format: " & ex.Message)
            ' A string too short for the indexes read above raises an exception, which is logged,
            ' and an empty description is returned.
            sTriggerInfo = ""

        End Try
        Return sTriggerInfo

    End Function

End Class
End Namespace
