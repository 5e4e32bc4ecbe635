''' <summary>
''' Options dialog that copies the global settings into its controls on load, lets the user preview
''' speech output, and writes the controls back to the globals when OK is pressed. Load fills the
''' voice and output-device lists from gsapi. It also records the starting port number and audio
''' device, so that ButOK_Click can later decide whether to show a restart message. OK saves the
''' settings and reapplies voice, speed, volume and output through gsapi. It then flags the phrases
''' and grammar for reload, deletes the cached final grammar file, and reinitialises gsapi only when
''' the main form reports a connection. The plugin combo and list are filled from gAllPlugins,
''' although the plugin tab is removed during load.
''' </summary>
Public Class FrmOptions
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Cleared at the end of FrmOptions_Load, after every control has been set; set to True only in
    ''' ChkVREnabled_CheckedChanged.
    ''' </summary>
    Dim gVRChanged As Boolean
    ''' <summary>
    ''' Loop variable shared by both For Each loops in FrmOptions_Load; afterwards it still holds
    ''' the last enumerated token.
    ''' </summary>
    Private Token As SpeechLib.ISpeechObjectToken
    ''' <summary>
    ''' Port number as it was at load time; ButOK_Click compares it with the new value to decide
    ''' whether to ask for a restart.
    ''' </summary>
    Private PrevPortNumber As Integer
    ''' <summary>
    ''' Output device as it was at load time; ButOK_Click compares it with the new selection to
    ''' decide whether to ask for a restart.
    ''' </summary>
    Private gLastAudioDevice As String

    ''' <summary>
    ''' The server box can be edited only when not connecting locally;
    ''' ChkConnectLocal_CheckedChanged_1 applies the same rule.
    ''' </summary>
    Public Sub FixForm()
        If ChkConnectLocal.Checked = True Then
            TxtServer.Enabled = False
        Else
            TxtServer.Enabled = True
        End If
    End Sub

    Private Sub FrmOptions_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any failing statement is skipped and loading continues. For example, a gTTSSpeed of 12
        ' is above the slider's Maximum of 10, so that assignment fails and the slider keeps its
        ' previous value.
        On Error Resume Next

        Me.Icon = GetEmbeddedIcon("Speaker.W95MBX04R.ICO")

        ' Removes the fourth page by index, yet LoadPlugins still fills the controls on that page.
        Tab1.TabPages.RemoveAt(3)  ' Remove the plugins tab

        If gAutoConnect = True Then ChkAutoConnect.Checked = True
        If gConnectLocal = True Then
            ChkConnectLocal.Checked = True
            TxtServer.Enabled = False
        End If
        TxtAutoConnectTimeout.Text = Convert.ToString(gAutoConnectTimeout)
        TxtServer.Text = gServer
        TxtPortNumber.Text = gPortNumber
        PrevPortNumber = gPortNumber
        lblInstName.Text = gInstanceName

        LblHostName.Text = gLocalHostName

        ' The range is set before Value so that a saved speed between -10 and 10 is accepted.
        RateSldr.Minimum = -10
        RateSldr.Maximum = 10
        RateSldr.Value = gTTSSpeed
        VolSlider.Minimum = 0
        VolSlider.Maximum = 100
        VolSlider.Value = gTTSVolume
        For Each Token In gsapi.GetVoiceList()
            VoiceCB.Items.Add(Token.GetDescription())
        Next
        ' Selection matches the description strings added above; if the saved name is not in the
        ' list, the current selection is left as it is.
        VoiceCB.SelectedItem = gTTSVoice

        For Each Token In gsapi.GetDeviceList
            AudioOutputCB.Items.Add(Token.GetDescription())
        Next

        ' An empty saved device falls back to gsapi's current device, and that fallback is written
        ' back into the global itself.
        If gTTSDevice = "" Then gTTSDevice = gsapi.GetCurrentAudioDevice()

        AudioOutputCB.SelectedItem = gTTSDevice
        gLastAudioDevice = gTTSDevice


        ChkSpeakFalseVR.Checked = gSpeakFalseVR
        ChkVREnabled.Checked = gVREnabled
        ChkSpeakBalloon.Checked = gSpeakBalloon
        chkStartMinimized.Checked = gStartMinimized

        TxtAttentionPhrase.Text = gAttentionPhrase
        YesPhrase.Text = gYesPhrase
        NoPhrase.Text = gNoPhrase
        txtDoNotUnderstand.Text = gDoNotUnderstand
        TxtAttentionAckPhrase.Text = gAttentionAckPhrase
        TxtIgnorePhrase.Text = gIgnorePhrase
        TxtIgnoreAckPhrase.Text = gIgnoreAckPhrase

        TxtCommandTimeout.Text = Convert.ToString(gCommandTimeout)

        TxtPassword.Text = gConnectionPassword
        TxtUser.Text = gConnectionUser

        ChkShowMediaControls.Checked = gShowMediaControls

        Tab1.SelectedTab = Tab1.TabPages.Item(0)

        LoadPlugins()  'Load the plugins listbox 

        InitToolTips()
        gVRChanged = False
    End Sub

    Public Sub InitToolTips()
        ToolTip1.SetToolTip(ChkConnectLocal, "Connect to HomeSeer on this computer, HomeSeer must be running on this computer")
        ToolTip1.SetToolTip(ChkAutoConnect, "Automatically connect when started, or if diconnected")
    End Sub

    Private Sub ButOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButOK.Click
        Try

            gAutoConnect = ChkAutoConnect.Checked
            ' Non-numeric text leaves the previous timeout unchanged; "12.7" becomes 12.7 through
            ' Val and then 13 through CInt.
            If IsNumeric(TxtAutoConnectTimeout.Text) Then gAutoConnectTimeout = CInt(Val(TxtAutoConnectTimeout.Text))

            gPortNumber = TxtPortNumber.Text
            gTTSSpeed = RateSldr.Value
            ' If nothing is selected, CStr of Nothing stores an empty string.
            gTTSVoice = CStr(VoiceCB.SelectedItem)
            gTTSDevice = CStr(AudioOutputCB.SelectedItem)
            gTTSVolume = VolSlider.Value
            gSpeakFalseVR = ChkSpeakFalseVR.Checked
            gVREnabled = ChkVREnabled.Checked
            gSpeakBalloon = ChkSpeakBalloon.Checked
            gAttentionPhrase = TxtAttentionPhrase.Text
            gYesPhrase = YesPhrase.Text
            gNoPhrase = NoPhrase.Text
            gDoNotUnderstand = txtDoNotUnderstand.Text
            gAttentionAckPhrase = TxtAttentionAckPhrase.Text
            gIgnorePhrase = TxtIgnorePhrase.Text
            gIgnoreAckPhrase = TxtIgnoreAckPhrase.Text
            If IsNumeric(TxtCommandTimeout.Text) Then gCommandTimeout = CInt(Val(TxtCommandTimeout.Text))
            gConnectionPassword = TxtPassword.Text
            gConnectionUser = TxtUser.Text
            gShowMediaControls = ChkShowMediaControls.Checked
            gStartMinimized = chkStartMinimized.Checked


            ' Runs before gConnectLocal and gServer are assigned, because the restart check
            ' further down needs their old values.
            SaveSettings()

            gsapi.SetVoice(gTTSVoice)
            gsapi.SetSpeed(gTTSSpeed)
            gsapi.SetVolume(gTTSVolume)
            gsapi.SetOutput(gTTSDevice)
            gPhrasesChanged = True  ' This causes the phrases to be reloaded
            gsapi.GrammarLoaded = False ' to reload the grammar since we changed the phrases

            'Delete the grammar file so that it gets reloaded
            Dim CurrentGrammarFile As String = gWorkingDir & "\Grammar\Grammar_" & gLocalHostName.Trim & "#" & gInstanceName.Trim & "_Final.xml"
            If IO.File.Exists(CurrentGrammarFile) Then
                ' A failed delete is ignored, and the reload flags above remain set.
                Try
                    IO.File.Delete(CurrentGrammarFile)
                Catch ex As Exception

                End Try
            End If

            ' gsapi is reinitialised only while connected; otherwise the new settings wait for the
            ' next initialisation.
            If gMainForm.ConnectionStatus = FrmSpeaker.connection_modes.MODE_CONNECTED Then
                gsapi.Init()
            End If

            If gShowMediaControls = True Then
                gMainForm.GroupMediaPlayer.Visible = True
            Else
                gMainForm.GroupMediaPlayer.Visible = False
            End If

            ' Compares against the device captured at load, not the value held before this save.
            If gTTSDevice <> gLastAudioDevice Then
                MsgBox("You have changed the audio output device, please re-start the speaker application for the change to take affect.", MsgBoxStyle.OkOnly, "Restart Required")
            End If
            ' Or evaluates all three tests. CDbl throws on non-numeric port text, which jumps to
            ' the Catch after SaveSettings and the gsapi calls have already run, so gConnectLocal
            ' and gServer stay unchanged.
            If ((CDbl(gPortNumber) <> PrevPortNumber) Or (ChkConnectLocal.Checked <> gConnectLocal) Or (TxtServer.Text <> gServer)) Then
                MsgBox("You have changed your connection options, please restart the application to re-connect to the server")
            End If
            gConnectLocal = ChkConnectLocal.Checked
            gServer = TxtServer.Text

        Catch ex As Exception
            MsgBox("Error saving settings, check your settings and make sure all values are valid.")

        End Try
        ' Reached both after a successful save and after the error message.
        Me.Close()
    End Sub

    Private Sub ButCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButCancel.Click
        Me.Close()
    End Sub

    Private Sub ChkConnectLocal_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        FixForm()
    End Sub

    Private Sub ChkVREnabled_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        gVRChanged = True
    End Sub

    Private Sub AudioOutputCB_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub VoiceCB_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub RateSldr_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Sends the speed straight to gsapi without touching gTTSSpeed.
        gsapi.SetSpeed(RateSldr.Value)
    End Sub

    Public Function GetEmbeddedIcon(ByVal strName As String) As System.Drawing.Icon
        Try
            ' The name must be the full manifest resource name. If it does not exist, the stream
            ' is Nothing, the Icon constructor throws, and Nothing is returned.
            Return New Drawing.Icon(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(strName))
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Function GetListOfEmbeddedResources() As Array
        ' Returns the manifest names as a String array typed as Array.
        Return Reflection.Assembly.GetExecutingAssembly.GetManifestResourceNames()
    End Function

    Private Sub VolSlider_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        gsapi.SetVolume(VolSlider.Value)
    End Sub

    Private Sub btnTTSTest_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTTSTest.Click
        ' Disabled while Speak runs. Voice, speed and volume are applied to gsapi immediately, so
        ' pressing Cancel afterwards leaves gsapi with the tested values while the globals keep
        ' their old ones.
        btnTTSTest.Enabled = False
        gsapi.SetVoice(CStr(VoiceCB.SelectedItem))
        gsapi.SetSpeed(RateSldr.Value)
        gsapi.SetVolume(VolSlider.Value)
        gsapi.Speak("This is what I sound like.  Testing 1, 2, 3", True)
        btnTTSTest.Enabled = True
    End Sub

    Private Sub LoadPlugins()
        Dim i As Integer
        Dim j As Integer
        Dim PluginAlreadySelected As Boolean

        ' Entries with an empty name are skipped, as are names already in ListBoxPlugins; an
        ' exception skips only the current entry.
        For i = 0 To UBound(gAllPlugins)
            Try
                If gAllPlugins(i).name <> "" Then
                    PluginAlreadySelected = False
                    If ListBoxPlugins.Items.Count > 0 Then
                        For j = 0 To ListBoxPlugins.Items.Count - 1
                            If gAllPlugins(i).name = ListBoxPlugins.Items(j) Then PluginAlreadySelected = True
                        Next
                    End If
                    If PluginAlreadySelected = False Then
                        CmbPlugins.Items.Add(gAllPlugins(i).name)
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

    End Sub

    Private Sub ButtonAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAdd.Click
        Try
            If CmbPlugins.Text <> "" Then
                ' FindStringExact ignores case, so "abc" counts as a duplicate of "ABC". The added
                ' name also stays in the combo.
                If ListBoxPlugins.FindStringExact(CmbPlugins.Text) = ListBox.NoMatches Then
                    ListBoxPlugins.Items.Add(CmbPlugins.Text)
                Else
                    MsgBox("Plug-in already added. Duplicate plug-ins of the same type is not allowed.")
                End If
            Else
                MsgBox("Please select a plugin from drop down list before clicking Add")
            End If
        Catch ex As Exception

        End Try
    End Sub


    Private Sub ButtonRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRemove.Click
        Try
            ' With nothing selected, SelectedIndex is -1, so RemoveAt throws and the exception is
            ' swallowed.
            Me.ListBoxPlugins.Items.RemoveAt(Me.ListBoxPlugins.SelectedIndex)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ChkConnectLocal_CheckedChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkConnectLocal.CheckedChanged
        ' Same rule as FixForm, run whenever the local-connection box changes.
        If ChkConnectLocal.Checked = True Then
            TxtServer.Enabled = False
        Else
            TxtServer.Enabled = True
        End If
    End Sub
End Class
