' Renders an HTML status page with one form per thermostat in gStatColl, and applies the actions
' posted back from those forms. BuildPage walks the collection and gets each thermostat's table
' from GetStatStatusHTML; thermostats without a device object are dropped through PlugRef. PagePut
' parses the post into the shared lPairs/tPair fields with GetFormData and finds the target
' thermostat through the hidden LabelNumber field. It then optionally polls and tries a setpoint,
' fan-mode or mode change in that order, and the first that fires jumps to the end. Every path
' ends by calling BuildPage, so the caller always gets a freshly rendered page, and the field and
' button names written by GetStatStatusHTML are exactly the names PagePut looks for.
Imports Scheduler.ZWTherm_Util
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWAVETHERM
''' <summary>
''' Inheriting MarshalByRefObject lets code in another application domain call this instance through
''' a proxy instead of receiving a copy.
''' </summary>
<Serializable()> _
Public Class Statuspage
    Inherits MarshalByRefObject

    Public link As String
    Public linktext As String
    Public page_title As String

    ''' <summary>
    ''' Set by GetFormData on each PagePut call; every pair loop runs from 0 to lPairs - 1, so a
    ''' count of zero means no loop body runs and the page is simply re-rendered.
    ''' </summary>
    Friend lPairs As Integer 'the number of name - value pairs
    ''' <summary>
    ''' Overwritten by GetFormData on every PagePut call, so it only ever holds the pairs of the
    ''' most recent post.
    ''' </summary>
    Friend tPair() As pair 'the array of name - value pairs
    ''' <summary>
    ''' Read only by BuildPage to drop thermostats with no device object; when it is Nothing such
    ''' thermostats are logged but left in the collection.
    ''' </summary>
    Friend PlugRef As HSPI 'the reference to the plugin interface class

    ''' <summary>
    ''' The lnk argument is not used; the result is always the full page from BuildPage.
    ''' </summary>
    Public Function GenPage(ByVal lnk As String) As String
        Return BuildPage()
    End Function

    ''' <summary>
    ''' Each thermostat becomes its own form, so a submit posts only that thermostat's fields,
    ''' including the hidden LabelNumber that PagePut relies on. If anything throws, the error is
    ''' logged and its text is returned in place of the page.
    ''' </summary>
    Private Function BuildPage() As String

        Try
            Dim stb As New System.Text.StringBuilder

            stb.Append("<br>" & vbCrLf)

            ' Nothing entries are skipped without output or logging.
            For Each kv As Thermostat In gStatColl
                If (Not (kv Is Nothing)) Then

                    ' GetStatStatusHTML calls methods on dv, so a thermostat without one cannot be
                    ' rendered and is removed instead of being shown.
                    If (kv.dv Is Nothing) Then
                        Log("A thermostat object is invalid and is being removed, at node number: " & kv.NodeNumber.ToString, lt.Debug)

                        ' Any failure during removal is swallowed so the remaining thermostats
                        ' still render.
                        Try
                            If (Not (PlugRef Is Nothing)) Then PlugRef.RemoveThermostat(kv.Number)

                        Catch ex As Exception

                        End Try

                    Else

                        ' Form name is built from the thermostat number, e.g. number 3 gives
                        ' "Therm3".
                        stb.Append(HTML_StartForm("Therm" & kv.Number.ToString))

                        stb.Append(GetStatStatusHTML(kv))

                        stb.Append(AddHidden("ref_page", "ZWStat_status"))

                        stb.Append("</form>" & vbCrLf)

                        stb.Append("<br>" & vbCrLf)
                        stb.Append("<br>" & vbCrLf)

                    End If
                End If
            Next
            stb.Append("<br>" & vbCrLf)
            Return stb.ToString

        Catch ex As Exception

            ' Erl() reports the last numbered line label reached, which is all the location detail
            ' this message carries.
            hsiface.WriteLog("ZWave Thermostats", "Error in Statuspage.Buildpage(" & Erl().ToString & "), " & ex.Message)
            Return "Error in Statuspage.Buildpage(" & Erl().ToString & "), " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Handles a posted form and returns the re-rendered page. At most one of the setpoint,
    ''' fan-mode or mode actions is applied per post, checked in that order. A poll request, if
    ''' present, runs before them and does not stop them.
    ''' </summary>
    Public Function PagePut(ByVal data As String) As String

        Dim pi As Integer = 0
        Dim StatNum As Integer = -1

        ' Fills lPairs and tPair from the raw post body; all later steps read only these fields.
        GetFormData(data, lPairs, tPair)
        Dim T As Thermostat = Nothing

        Try
            ' The first LabelNumber pair wins. Val reads the leading number, so "12" gives 12 and
            ' a non-numeric value gives 0.
            For pi = 0 To (lPairs - 1)
                If (tPair(pi).Name = "LabelNumber") Then
                    StatNum = Val(tPair(pi).Value)
                    Exit For
                End If
            Next pi

        Catch ex As Exception
            Log("Error, Exception in Z-Wave Thermostats: Getting Number: " & ex.Message, lt.Normal)
        End Try

        ' Covers both a missing LabelNumber (StatNum stays -1) and an unparseable one (Val gives
        ' 0); nothing is sent and the page is just redrawn.
        If (StatNum < 1) Then Return BuildPage()

        'ok find our stat to use
        Dim StatFound As Boolean = False

        Try
            ' T is declared outside the loop, so when no match is found it is left holding the
            ' last element enumerated. StatFound is what actually signals a match; T stays Nothing
            ' only for an empty collection.
            For Each T In gStatColl
                If (Not (T Is Nothing)) Then
                    If (T.Number = StatNum) Then
                        StatFound = True
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            Log("Error, Exception in Z-Wave Thermostats: Getting Therm reference: " & ex.Message, lt.Normal)
        End Try

        ' Either condition means there is no thermostat to act on.
        If (StatFound = False) Or (T Is Nothing) Then Return BuildPage()

        Try
            For pi = 0 To lPairs - 1
                ' Only the first "poll" pair is examined. The Update button from GetStatStatusHTML
                ' posts name "poll" with value "Update", which matches case-insensitively. The
                ' 2000 ms wait gives the device time to answer before the page is rendered. There
                ' is no jump to done here, so other actions in the same post still run.
                If (tPair(pi).Name = "poll") Then

                    If tPair(pi).Value.ToLower = "update" Then
                        T.Poll()

                        waitms(2000)
                    End If
                    Exit For
                End If
            Next

        Catch ex As Exception
            Log("Error, Exception in Z-Wave Thermostats: Polling: " & ex.Message, lt.Normal)
        End Try

        'let's set that setpoint
        Dim FoundSetPoint As Boolean
        ' Stays -1 unless the matching text box is posted; the later value > 0 test then skips the
        ' setpoint branch for missing, zero, negative or non-numeric input.
        Dim value As Double = -1.0
        Try
            For pi = 0 To lPairs - 1
                ' The first ButtonSet* pair decides the target: ButtonSetHeat selects the heat
                ' setpoint, and any other ButtonSet name selects the cool one.
                If (tPair(pi).Name.StartsWith("ButtonSet")) Then
                    'get the value
                    If (tPair(pi).Name = "ButtonSetHeat") Then
                        FoundSetPoint = True
                    Else
                        FoundSetPoint = False
                    End If

                    'set the setpoint
                    For pi2 As Integer = 0 To lPairs - 1
                        If (tPair(pi2).Name = "HeatSet") And FoundSetPoint Then
                            value = Val(tPair(pi2).Value.Trim)
                        End If

                        If (tPair(pi2).Name = "CoolSet") And (Not FoundSetPoint) Then
                            value = Val(tPair(pi2).Value.Trim)
                        End If
                    Next
                    Exit For
                End If
            Next

            ' A setpoint button posted with an empty or non-positive box falls through to the fan
            ' and mode sections instead of ending here.
            If (value > 0) Then
                If (FoundSetPoint) Then
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Setting the heat setpoint to " & value.ToString & " for Node " & T.NodeNumber.ToString)

                    T.CmdSetHeat(T.Number, value, 1)
                Else
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Setting the cool setpoint to " & value.ToString & " for Node " & T.NodeNumber.ToString)
                    T.CmdSetCool(T.Number, value, 1)
                End If

                If gZwave.IsDanfossRETBZ(T.dv) = True Or clsZwave.IsHorstmann_HRT4ZW_Transmitter(T.dv) Then
                    'the Danfoss RET BZ does not accept the setpoint request message, must ignore it on this device.
                Else
                    ' The follow-up Setpoint request is sent with 1 after a heat change and 2
                    ' after a cool change.
                    If (FoundSetPoint) Then
                        T.SendCMD(Thermostat.EVals.Setpoint, True, "", 1, False)
                    Else
                        T.SendCMD(Thermostat.EVals.Setpoint, True, "", 2, False)
                    End If
                End If

                ' Ends processing so the fan and mode sections are not evaluated for this post.
                GoTo done
            End If
        Catch ex As Exception
            Log("Error, Exception in Z-Wave Thermostats: Setting Setpoint: " & ex.Message, lt.Normal)
        End Try

        'let's set the fan mode
        Try
            For pi = 0 To lPairs - 1
                ' The first ButtonFan* pair is acted on. A name not listed below sends no fan
                ' command but still waits and issues the FanSet request before jumping to done.
                If (tPair(pi).Name.StartsWith("ButtonFan")) Then

                    Select Case tPair(pi).Name
                        Case "ButtonFanOn"
                            T.CmdSetFan(T.Number, Thermostat.TFM.On, 1)
                        Case "ButtonFanAuto"
                            T.CmdSetFan(T.Number, Thermostat.TFM.Auto, 1)
                        Case "ButtonFanHigh"
                            T.CmdSetFan(T.Number, Thermostat.TFM.OnHigh, 1)
                        Case "ButtonFanAutoHigh"
                            T.CmdSetFan(T.Number, Thermostat.TFM.AutoHigh, 1)
                        Case Else

                    End Select
                    'wait a second to give the thermostat a chance to ACK
                    waitms(500)
                    ' Together with the waits around it, this adds about one second before the
                    ' page is rebuilt, so the fan mode shown is what the device reports
                    ' afterwards.
                    T.SendCMD(Thermostat.EVals.FanSet, True, "", 1, False)
                    waitms(500)

                    GoTo done
                End If
            Next
        Catch ex As Exception
            Log("Error, Exception in Z-Wave Thermostats: Setting Fan Mode: " & ex.Message, lt.Normal)
        End Try

        'let's set the thermostat mode
        Try
            ' Works the same way as the fan section: the first ButtonMode* pair is used, an
            ' unlisted name still triggers the ModeSet request, and the two waits add about 1.25
            ' seconds. Each case name matches a button emitted in GetStatStatusHTML.
            For pi = 0 To lPairs - 1
                If (tPair(pi).Name.StartsWith("ButtonMode")) Then
                    Select Case tPair(pi).Name
                        Case "ButtonModeAuto"
                            T.CmdSetMode(T.Number, Thermostat.TM.Auto, 1)
                        Case "ButtonModeHeat"
                            T.CmdSetMode(T.Number, Thermostat.TM.Heat, 1)
                        Case "ButtonModeCool"
                            T.CmdSetMode(T.Number, Thermostat.TM.Cool, 1)
                        Case "ButtonModeAux"
                            T.CmdSetMode(T.Number, Thermostat.TM.AuxEmerg, 1)
                        Case "ButtonModeOff"
                            T.CmdSetMode(T.Number, Thermostat.TM.Off, 1)
                        Case "ButtonModeResume"
                            T.CmdSetMode(T.Number, Thermostat.TM.Resume, 1)
                        Case "ButtonModeFanOnly"
                            T.CmdSetMode(T.Number, Thermostat.TM.FanOnly, 1)
                        Case "ButtonModeFurnace"
                            T.CmdSetMode(T.Number, Thermostat.TM.Furnace, 1)
                        Case "ButtonModeDryAir"
                            T.CmdSetMode(T.Number, Thermostat.TM.DryAir, 1)
                        Case "ButtonModeMoistAir"
                            T.CmdSetMode(T.Number, Thermostat.TM.MoistAir, 1)
                        Case "ButtonModeAutoChg"
                            T.CmdSetMode(T.Number, Thermostat.TM.AutoChangeover, 1)
                        Case "ButtonModeAway"
                            T.CmdSetMode(T.Number, Thermostat.TM.Away, 1)
                        Case "ButtonModeEnergyHeat"
                            T.CmdSetMode(T.Number, Thermostat.TM.EnergySaveHeat, 1)
                        Case "ButtonModeEnergyCool"
                            T.CmdSetMode(T.Number, Thermostat.TM.EnergySaveCool, 1)
                        Case Else
                    End Select
                    'wait a second to give the thermostat a chance to ACK
                    waitms(750)
                    T.SendCMD(Thermostat.EVals.ModeSet, True, "", 1, False)
                    waitms(500)

                    GoTo done
                End If
            Next
        Catch ex As Exception
            Log("Error, Exception in Z-Wave Thermostats: Setting Mode: " & ex.Message, lt.Normal)
        End Try
' Every action branch and every fall-through meet here, so the response always reflects the
' thermostat's state after the command.
done:
        Return BuildPage()
    End Function

    'Generates the status HTML for a single Z-Wave Thermostat
    Private Function GetStatStatusHTML(ByRef T As Thermostat) As String

        ' Builds one bordered table: a temperature cell spanning six rows, then setpoint, fan
        ' mode, fan state, mode and operating-state rows, a row with the Update button, and a
        ' status row with the hidden LabelNumber. On an exception, the HTML built so far is
        ' returned as is.
        If (T Is Nothing) Then Return ""

        Dim stb As New System.Text.StringBuilder
        Dim location As String = ""

        Try
            'start the status table for the stat
            stb.Append("<br>" & vbCrLf)

            'display the name of the therm
            stb.Append("<b>")
            stb.Append("<font size=""4pt"">")
            ' Trim removes the stray space left when Location or Name is empty.
            location = (T.Location & " " & T.Name)
            stb.Append(location.Trim)
            stb.Append("</font>")
            stb.Append("<br>" & vbCrLf)

            'display the current status of the therm
            stb.Append("<table style=""background-color: #f5f5f5; border-right: thin solid black; " & _
             "border-top: thin solid black; border-left: black thin solid; border-bottom: black thin solid;"" " & _
             "cellpadding=""0"" cellspacing=""0"" id=""Table1"">")
            stb.Append("<tr>")
            stb.Append("<td rowspan=""6"" style=""border-top-width: thin; border-left-width: thin; vertical-align: middle; " & _
                                "border-top-color: black; background-color:  #00ccff; text-align: center; border-right-width: thin; " & _
                                "border-right-color: black; border-bottom-width: thin; border-bottom-color: black;"" >")
            stb.Append("<font Bold=""True"" Size=""22pt"" Italic=""False"">")

            'If this is a Danfoss RETBZ Danfoss thermostat, then we need to indicate that the mode is always heating.
            If gZwave.IsDanfossRETBZ(T.dv) = True Then
                ' This assigns to the thermostat object itself, so Heat persists in T.Mode beyond
                ' this render, and the mode-dependent rows below use it.
                If T.Mode <> Thermostat.TM.Heat Then
                    T.Mode = Thermostat.TM.Heat
                End If
            End If

            ' HS is indexed by the current mode; once that entry has been set, the temperature is
            ' scaled by its precision and labeled with its scale.
            If T.HS(T.Mode).HasBeenSet Then

                If (T.dv.ZWave_CheckClass(CommandClasses.Types.ThermostatSetPoint)) Then 'Thermostat Setpoint

                    'set point is considered the most valuable piece of info
                    Dim prec As Integer = CInt(T.HS(T.Mode).Precision)
                    ' Example: Temperature 215 with Precision 10 shows as 21.5; the unit is F only
                    ' when the entry's scale is Fahrenheit, otherwise C.
                    Dim temp As Double = CDbl(T.Temperature / prec)
                    stb.Append(Format(temp, "##0.0") & "&deg;" & IIf(T.HS(T.Mode).Scale = Thermostat.TS.Fahrenheit, "F", "C"))
                Else
                    stb.Append(AddNBSP(1))
                End If
            Else
                ' Without a set HS entry, a multilevel sensor reading is shown unscaled and
                ' without a unit. This path also checks dv for Nothing before calling it.
                If (CBool(T.dv IsNot Nothing AndAlso T.dv.ZWave_CheckClass(CommandClasses.Types.SensorMultilevel))) Then
                    stb.Append(Format(T.Temperature, "##0.0"))

                Else
                    stb.Append("&nbsp;")

                End If

            End If
            stb.Append("</td>")

            'enter in the heat setpoint
            If (T.dv.ZWave_CheckClass(CommandClasses.Types.ThermostatSetPoint)) Then 'Thermostat Setpoint
                ' The heat row appears only in Auto, AutoChangeover, EnergySaveHeat, Furnace or
                ' Heat. The HeatSet box and ButtonSetHeat button are what PagePut reads, and in
                ' EnergySaveHeat the box is pre-filled with the energy-saver value.
                If (T.Mode = Thermostat.TM.Auto) Or (T.Mode = Thermostat.TM.AutoChangeover) Or (T.Mode = Thermostat.TM.EnergySaveHeat) Or (T.Mode = Thermostat.TM.Furnace) Or (T.Mode = Thermostat.TM.Heat) Then

                    stb.Append("<td style="" border-left: solid thin; font-weight: bold;"">" & vbCrLf)
                    stb.Append("Heat Setpoint:")
                    stb.Append("</td>" & vbCrLf)

                    stb.Append("<td id=""Td2"" >")
                    If (T.Mode = Thermostat.TM.EnergySaveHeat) Then
                        stb.Append(FormTextBox("", "HeatSet", T.EnergySaverHeatSet.ToString, 6))
                    Else
                        stb.Append(FormTextBox("", "HeatSet", T.HeatSet.ToString, 6))
                    End If

                    stb.Append("</td>" & vbCrLf)

                    stb.Append("<td id=""Td1"" style=""width: 400px"">")
                    stb.Append(FormButton("ButtonSetHeat", "Set Heat Setpoint", , , "linkrowbuttonplugin", True))
                    stb.Append("</td>" & vbCrLf)
                Else

                End If
            End If
            ' Closes the first row, which holds the temperature cell even when no heat-setpoint
            ' cells were added.
            stb.Append("</tr>" & vbCrLf)

            ' For the Danfoss RET BZ the cool, fan mode, fan state, mode and mode-state rows are
            ' all left out, so only the temperature row and the two closing rows remain.
            If Not (gZwave.IsDanfossRETBZ(T.dv) = True) Then

                'cool setpoint
                If (T.dv.ZWave_CheckClass(CommandClasses.Types.ThermostatSetPoint)) Then 'Thermostat Setpoint
                    stb.Append("<tr>")
                    ' The cool row appears for Cool, EnergySaveCool and Auto only, not
                    ' AutoChangeover. The surrounding tr is written even when this test fails,
                    ' leaving an empty row.
                    If (T.Mode = Thermostat.TM.Cool) Or (T.Mode = Thermostat.TM.EnergySaveCool) Or (T.Mode = Thermostat.TM.Auto) Then
                        stb.Append("<td style="" border-left: solid thin"">" & vbCrLf)
                        stb.Append("<strong>")
                        stb.Append("Cool Setpoint:")
                        stb.Append("</strong>")
                        stb.Append("</td>" & vbCrLf)

                        stb.Append("<td>")
                        If (T.Mode = Thermostat.TM.EnergySaveCool) Then
                            stb.Append(FormTextBox("", "CoolSet", T.EnergySaverCoolSet.ToString, 6))
                        Else
                            stb.Append(FormTextBox("", "CoolSet", T.CoolSet.ToString, 6))
                        End If

                        stb.Append("</td>" & vbCrLf)

                        stb.Append("<td style=""width: 400px"" >")
                        stb.Append(FormButton("ButtonSetCool", "Set Cool Setpoint", , , "linkrowbuttonplugin", True))
                        stb.Append("</td>" & vbCrLf)
                    End If
                    stb.Append("</tr>" & vbCrLf)
                End If

                'fan mode
                stb.Append("<tr>")
                ' The row tags are written regardless, so a thermostat without fan-mode support
                ' gets an empty row. A fan mode value not listed below shows as "Unknown".
                If (T.SupportsFanMode) Then
                    stb.Append("<td style=""border-left: solid thin "">" & vbCrLf)
                    stb.Append("<strong>")
                    stb.Append("Fan Mode:")
                    stb.Append("</strong>")
                    stb.Append("</td>" & vbCrLf)

                    stb.Append("<td>")
                    Select Case T.FanMode
                        Case Thermostat.TFM.Auto
                            stb.Append("Auto")
                        Case Thermostat.TFM.AutoHigh
                            stb.Append("Auto High")
                        Case Thermostat.TFM.On
                            stb.Append("On")
                        Case Thermostat.TFM.OnHigh
                            stb.Append("On High")
                        Case Else
                            stb.Append("Unknown")
                    End Select
                    stb.Append("</td>" & vbCrLf)

                    stb.Append("<td style=""width: 400px"">")
                    ' A button appears only for fan modes the device reports as supported; the
                    ' button names are the case labels PagePut's fan section matches.
                    If (T.FanModeSupported(Thermostat.TFM.On)) Then
                        stb.Append(FormButton("ButtonFanOn", "Fan On", , , "linkrowbuttonplugin", True))
                    End If

                    If (T.FanModeSupported(Thermostat.TFM.Auto)) Then
                        stb.Append(FormButton("ButtonFanAuto", "Fan Auto", , , "linkrowbuttonplugin", True))
                    End If

                    If (T.FanModeSupported(Thermostat.TFM.OnHigh)) Then
                        stb.Append(FormButton("ButtonFanHigh", "Fan High", , , "linkrowbuttonplugin", True))
                    End If

                    If (T.FanModeSupported(Thermostat.TFM.AutoHigh)) Then
                        stb.Append(FormButton("ButtonFanAutoHigh", "Fan Auto High", , , "linkrowbuttonplugin", True))
                    End If
                    stb.Append("</td>" & vbCrLf)

                End If
                stb.Append("</tr>" & vbCrLf)

                'fan state
                stb.Append("<tr>")
                If (T.SupportsFanState) Then
                    stb.Append("<td style=""border-left: solid thin "">" & vbCrLf)
                    stb.Append("<strong>")
                    stb.Append("Fan&nbsp;State:")
                    stb.Append("</strong>")
                    stb.Append("</td>" & vbCrLf)

                    stb.Append("<td>")
                    ' There is no Case Else, so an unlisted fan state leaves the cell blank.
                    Select Case T.FanOperating
                        Case Thermostat.TFS.Idle
                            stb.Append("Idle")
                        Case Thermostat.TFS.OnHigh
                            stb.Append("On High")
                        Case Thermostat.TFS.OnLow
                            stb.Append("On Low")
                    End Select
                    stb.Append("</td>" & vbCrLf)

                    stb.Append("<td style=""width: 400px"">")
                    stb.Append("</td>" & vbCrLf)
                End If
                stb.Append("</tr>" & vbCrLf)

                'mode
                stb.Append("<tr>")
                stb.Append("<td style="" border-left: solid thin;"">" & vbCrLf)
                stb.Append("<strong>")
                stb.Append("Mode:")
                stb.Append("</strong>")
                stb.Append("</td>" & vbCrLf)


                stb.Append(HTML_StartCell())
                Select Case T.Mode
                    Case Thermostat.TM.Auto
                        stb.Append("Auto")
                    Case Thermostat.TM.AutoChangeover
                        stb.Append("Auto Changeover")
                    Case Thermostat.TM.AuxEmerg
                        stb.Append("Aux/Emerg")
                    Case Thermostat.TM.Cool
                        stb.Append("Cool")
                    Case Thermostat.TM.DryAir
                        stb.Append("Dry Air")
                    Case Thermostat.TM.EnergySaveCool
                        stb.Append("Energy Save Cool")
                    Case Thermostat.TM.EnergySaveHeat
                        stb.Append("Energy Save Heat")
                    Case Thermostat.TM.FanOnly
                        stb.Append("Fan Only")
                    Case Thermostat.TM.Furnace
                        stb.Append("Furnace")
                    Case Thermostat.TM.Heat
                        stb.Append("Heat")
                    Case Thermostat.TM.MoistAir
                        stb.Append("Moist Air")
                    Case Thermostat.TM.Off
                        stb.Append("Off")
                    Case Thermostat.TM.Resume
                        stb.Append("Resume")
                    Case Thermostat.TM.Away
                        stb.Append("Away")
                    Case Else
                        stb.Append("Unknown")
                End Select
                stb.Append("</td>" & vbCrLf)

                stb.Append("<td style=""width: 400px"" >")
                ' Buttons are emitted only for supported modes, and each name matches a case in
                ' PagePut's mode section. The break below splits them into two lines in the cell.
                If (T.ModeSupported(Thermostat.TM.Auto)) Then
                    stb.Append(FormButton("ButtonModeAuto", "Auto", , , "linkrowbuttonplugin", True))
                End If
                If (T.ModeSupported(Thermostat.TM.Heat)) Then
                    stb.Append(FormButton("ButtonModeHeat", "Heat", , , "linkrowbuttonplugin", True))
                End If
                If (T.ModeSupported(Thermostat.TM.Cool)) Then
                    stb.Append(FormButton("ButtonModeCool", "Cool", , , "linkrowbuttonplugin", True))
                End If
                If (T.ModeSupported(Thermostat.TM.AuxEmerg)) Then
                    stb.Append(FormButton("ButtonModeAux", "Aux", , , "linkrowbuttonplugin", True))
                End If
                If (T.ModeSupported(Thermostat.TM.Off)) Then
                    stb.Append(FormButton("ButtonModeOff", "Off", , , "linkrowbuttonplugin", True))
                End If
                If (T.ModeSupported(Thermostat.TM.Resume)) Then
                    stb.Append(FormButton("ButtonModeResume", "Resume", , , "linkrowbuttonplugin", True))
                End If
                If (T.ModeSupported(Thermostat.TM.FanOnly)) Then
                    stb.Append(FormButton("ButtonModeFanOnly", "Fan Only", , , "linkrowbuttonplugin", True))
                End If
                stb.Append("<br>" & vbCrLf)
                If (T.ModeSupported(Thermostat.TM.Furnace)) Then
                    stb.Append(FormButton("ButtonModeFurnace", "Furnace", , , "linkrowbuttonplugin", True))
                End If
                If (T.ModeSupported(Thermostat.TM.DryAir)) Then
                    stb.Append(FormButton("ButtonModeDryAir", "Dry Air", , , "linkrowbuttonplugin", True))
                End If
                If (T.ModeSupported(Thermostat.TM.MoistAir)) Then
                    stb.Append(FormButton("ButtonModeMoistAir", "Moist Air", , , "linkrowbuttonplugin", True))
                End If
                If (T.ModeSupported(Thermostat.TM.AutoChangeover)) Then
                    stb.Append(FormButton("ButtonModeAutoChg", "Auto Changeover", , , "linkrowbuttonplugin", True))
                End If
                If (T.ModeSupported(Thermostat.TM.Away)) Then
                    stb.Append(FormButton("ButtonModeAway", "Away", , , "linkrowbuttonplugin", True))
                End If
                If (T.ModeSupported(Thermostat.TM.EnergySaveHeat)) Then
                    stb.Append(FormButton("ButtonModeEnergyHeat", "Energy Saver Heat", , , "linkrowbuttonplugin", True))
                End If
                If (T.ModeSupported(Thermostat.TM.EnergySaveCool)) Then
                    stb.Append(FormButton("ButtonModeEnergyCool", "Energy Saver Cool", , , "linkrowbuttonplugin", True))
                End If

                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)

                'condition (mode state)
                stb.Append("<tr>")
                ' An unlisted operating value leaves the cell blank, because this Select has no
                ' Case Else.
                If (T.SupportsOperating(T.Number)) Then
                    stb.Append("<td style=""border-left: solid thin "">" & vbCrLf)
                    stb.Append("<strong>")
                    stb.Append("Mode&nbsp;State:")
                    stb.Append("</strong>")
                    stb.Append("</td>" & vbCrLf)

                    stb.Append("<td>")
                    Select Case T.ModeOperating
                        Case Thermostat.TMO.Cool
                            stb.Append("Cooling")
                        Case Thermostat.TMO.FanOnly
                            stb.Append("Fan Only")
                        Case Thermostat.TMO.Heat
                            stb.Append("Heating")
                        Case Thermostat.TMO.Idle
                            stb.Append("Idle")
                        Case Thermostat.TMO.PendingCool
                            stb.Append("Cool Pending")
                        Case Thermostat.TMO.PendingHeat
                            stb.Append("Heat Pending")
                        Case Thermostat.TMO.VentOn
                            stb.Append("Vent On")
                    End Select
                    stb.Append("</td>" & vbCrLf)

                    stb.Append("<td style=""width: 400px"">")
                    stb.Append("</td>" & vbCrLf)
                End If
                stb.Append("</tr>" & vbCrLf)
            End If

            'status
            stb.Append("<tr>" & vbCrLf)
            stb.Append("<td style=""border-top: solid thin black;"">")
            stb.Append(AddNBSP(1))
            stb.Append("</td>" & vbCrLf)
            stb.Append("<td colspan=""2"" style=""border-top: thin solid black;"">" & vbCrLf)
            stb.Append(AddNBSP(1))
            stb.Append("</td>" & vbCrLf)
            stb.Append("<td style=""border-top: thin solid black; align: right; width: 400px;"">" & vbCrLf)
            ' The Update button is offered only for devices that IsListener accepts. Its name
            ' "poll" and value "Update" are what PagePut checks before polling.
            If gZwave.IsListener(T.dv) Then
                stb.Append("<input style=""color: Navy; font-family: Tahoma, Verdana, HandelGothic, sans-serif; font-size: 6pt; padding: 0; background: url(/images/BravoBex/5-x-5_trans_spacer.gif) repeat-x; float:right;"" type=""submit"" name=""poll"" value=""Update"" >" & vbCrLf)
            End If
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            'condition (mode state)
            stb.Append("<tr>")
            stb.Append("<td colspan=""4"" style="" text-align: center; "">")
            stb.Append(HTML_StartFont("#008000"))
            stb.Append(T.Status)
            stb.Append("</font>")

            ' This hidden field travels inside the form opened in BuildPage and is how PagePut
            ' knows which thermostat a post targets; without it, PagePut only redraws the page.
            stb.Append(AddHidden("LabelNumber", T.Number.ToString))

            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)


            stb.Append("</table>" & vbCrLf)

        Catch ex As Exception
            ' Logged rather than rethrown, so BuildPage still adds this thermostat's form, which
            ' may hold only part of the table.
            hsiface.WriteLog("ZWave Thermostats Error", "Exception getting thermostat status page(" & (Erl).ToString & "): " & ex.Message)
        End Try
        Return stb.ToString

    End Function



End Class

End Namespace
