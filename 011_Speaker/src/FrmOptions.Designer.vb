<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmOptions
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents ChkShowMediaControls As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents AudioOutputCB As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtDoNotUnderstand As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents YesPhrase As System.Windows.Forms.TextBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents NoPhrase As System.Windows.Forms.TextBox
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.TxtUser = New System.Windows.Forms.TextBox
        Me.TxtPortNumber = New System.Windows.Forms.TextBox
        Me.TxtServer = New System.Windows.Forms.TextBox
        Me.ChkConnectLocal = New System.Windows.Forms.CheckBox
        Me.ButCancel = New System.Windows.Forms.Button
        Me.ButOK = New System.Windows.Forms.Button
        Me.Tab1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.LblHostName = New System.Windows.Forms.Label
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.lblInstName = New System.Windows.Forms.Label
        Me.GroupBox5 = New System.Windows.Forms.GroupBox
        Me.ChkShowMediaControls = New System.Windows.Forms.CheckBox
        Me.chkStartMinimized = New System.Windows.Forms.CheckBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.TxtPassword = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.TxtAutoConnectTimeout = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.ChkAutoConnect = New System.Windows.Forms.CheckBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.GroupBox6 = New System.Windows.Forms.GroupBox
        Me.AudioOutputCB = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.ChkSpeakBalloon = New System.Windows.Forms.CheckBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.VolSlider = New System.Windows.Forms.TrackBar
        Me.VoiceCB = New System.Windows.Forms.ComboBox
        Me.btnTTSTest = New System.Windows.Forms.Button
        Me.Label5 = New System.Windows.Forms.Label
        Me.RateSldr = New System.Windows.Forms.TrackBar
        Me.Label4 = New System.Windows.Forms.Label
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.frmvr = New System.Windows.Forms.GroupBox
        Me.Label18 = New System.Windows.Forms.Label
        Me.Label17 = New System.Windows.Forms.Label
        Me.NoPhrase = New System.Windows.Forms.TextBox
        Me.YesPhrase = New System.Windows.Forms.TextBox
        Me.txtDoNotUnderstand = New System.Windows.Forms.TextBox
        Me.Label16 = New System.Windows.Forms.Label
        Me.TxtCommandTimeout = New System.Windows.Forms.TextBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.TxtIgnoreAckPhrase = New System.Windows.Forms.TextBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.TxtIgnorePhrase = New System.Windows.Forms.TextBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.TxtAttentionAckPhrase = New System.Windows.Forms.TextBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.TxtAttentionPhrase = New System.Windows.Forms.TextBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.ChkVREnabled = New System.Windows.Forms.CheckBox
        Me.ChkSpeakFalseVR = New System.Windows.Forms.CheckBox
        Me.TabPlugins = New System.Windows.Forms.TabPage
        Me.GroupBoxSelectedPlugIns = New System.Windows.Forms.GroupBox
        Me.ButtonRemove = New System.Windows.Forms.Button
        Me.ListBoxPlugins = New System.Windows.Forms.ListBox
        Me.GroupPluginsSelect = New System.Windows.Forms.GroupBox
        Me.ButtonAdd = New System.Windows.Forms.Button
        Me.CmbPlugins = New System.Windows.Forms.ComboBox
        Me.Tab1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.VolSlider, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RateSldr, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage3.SuspendLayout()
        Me.frmvr.SuspendLayout()
        Me.TabPlugins.SuspendLayout()
        Me.GroupBoxSelectedPlugIns.SuspendLayout()
        Me.GroupPluginsSelect.SuspendLayout()
        Me.SuspendLayout()
        '
        'TxtUser
        '
        Me.TxtUser.Location = New System.Drawing.Point(16, 120)
        Me.TxtUser.Name = "TxtUser"
        Me.TxtUser.Size = New System.Drawing.Size(216, 20)
        Me.TxtUser.TabIndex = 10
        Me.ToolTip1.SetToolTip(Me.TxtUser, "HomeSeer web username and password (must not be a guest user)")
        '
        'TxtPortNumber
        '
        Me.TxtPortNumber.Location = New System.Drawing.Point(240, 40)
        Me.TxtPortNumber.Name = "TxtPortNumber"
        Me.TxtPortNumber.Size = New System.Drawing.Size(40, 20)
        Me.TxtPortNumber.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.TxtPortNumber, "The port to connect on, 10401 is the default")
        '
        'TxtServer
        '
        Me.TxtServer.Location = New System.Drawing.Point(16, 40)
        Me.TxtServer.Name = "TxtServer"
        Me.TxtServer.Size = New System.Drawing.Size(216, 20)
        Me.TxtServer.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me.TxtServer, "Enter the hostname or IP address of the HomeSeer server to connect to")
        '
        'ChkConnectLocal
        '
        Me.ChkConnectLocal.Location = New System.Drawing.Point(16, 72)
        Me.ChkConnectLocal.Name = "ChkConnectLocal"
        Me.ChkConnectLocal.Size = New System.Drawing.Size(96, 24)
        Me.ChkConnectLocal.TabIndex = 5
        Me.ChkConnectLocal.Text = "Connect Local"
        Me.ToolTip1.SetToolTip(Me.ChkConnectLocal, "Check to connect to HomeSeer on the local PC")
        '
        'ButCancel
        '
        Me.ButCancel.Location = New System.Drawing.Point(336, 416)
        Me.ButCancel.Name = "ButCancel"
        Me.ButCancel.Size = New System.Drawing.Size(80, 24)
        Me.ButCancel.TabIndex = 2
        Me.ButCancel.Text = "Cancel"
        '
        'ButOK
        '
        Me.ButOK.Location = New System.Drawing.Point(240, 416)
        Me.ButOK.Name = "ButOK"
        Me.ButOK.Size = New System.Drawing.Size(80, 24)
        Me.ButOK.TabIndex = 1
        Me.ButOK.Text = "OK"
        '
        'Tab1
        '
        Me.Tab1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Tab1.Controls.Add(Me.TabPage1)
        Me.Tab1.Controls.Add(Me.TabPage2)
        Me.Tab1.Controls.Add(Me.TabPage3)
        Me.Tab1.Controls.Add(Me.TabPlugins)
        Me.Tab1.Location = New System.Drawing.Point(8, 8)
        Me.Tab1.Name = "Tab1"
        Me.Tab1.SelectedIndex = 0
        Me.Tab1.Size = New System.Drawing.Size(424, 392)
        Me.Tab1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage1.Controls.Add(Me.GroupBox4)
        Me.TabPage1.Controls.Add(Me.GroupBox3)
        Me.TabPage1.Controls.Add(Me.GroupBox5)
        Me.TabPage1.Controls.Add(Me.GroupBox2)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(416, 366)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "General"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.LblHostName)
        Me.GroupBox4.Location = New System.Drawing.Point(8, 296)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(192, 48)
        Me.GroupBox4.TabIndex = 2
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Current Host Name"
        '
        'LblHostName
        '
        Me.LblHostName.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblHostName.Location = New System.Drawing.Point(16, 24)
        Me.LblHostName.Name = "LblHostName"
        Me.LblHostName.Size = New System.Drawing.Size(152, 16)
        Me.LblHostName.TabIndex = 0
        Me.LblHostName.Text = "LblHost"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.lblInstName)
        Me.GroupBox3.Location = New System.Drawing.Point(224, 296)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(184, 48)
        Me.GroupBox3.TabIndex = 3
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Current Instance Name"
        '
        'lblInstName
        '
        Me.lblInstName.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInstName.Location = New System.Drawing.Point(16, 24)
        Me.lblInstName.Name = "lblInstName"
        Me.lblInstName.Size = New System.Drawing.Size(152, 16)
        Me.lblInstName.TabIndex = 0
        Me.lblInstName.Text = "Label9"
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.ChkShowMediaControls)
        Me.GroupBox5.Controls.Add(Me.chkStartMinimized)
        Me.GroupBox5.Location = New System.Drawing.Point(8, 214)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(400, 72)
        Me.GroupBox5.TabIndex = 1
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Application Options"
        '
        'ChkShowMediaControls
        '
        Me.ChkShowMediaControls.Location = New System.Drawing.Point(155, 17)
        Me.ChkShowMediaControls.Name = "ChkShowMediaControls"
        Me.ChkShowMediaControls.Size = New System.Drawing.Size(221, 47)
        Me.ChkShowMediaControls.TabIndex = 1
        Me.ChkShowMediaControls.Text = "Show Media Player controls for HomeSeer ""MEDIA..."" script commands"
        '
        'chkStartMinimized
        '
        Me.chkStartMinimized.Location = New System.Drawing.Point(16, 32)
        Me.chkStartMinimized.Name = "chkStartMinimized"
        Me.chkStartMinimized.Size = New System.Drawing.Size(120, 16)
        Me.chkStartMinimized.TabIndex = 0
        Me.chkStartMinimized.Text = "Start Up Minimized"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label15)
        Me.GroupBox2.Controls.Add(Me.TxtUser)
        Me.GroupBox2.Controls.Add(Me.Label14)
        Me.GroupBox2.Controls.Add(Me.TxtPassword)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.TxtAutoConnectTimeout)
        Me.GroupBox2.Controls.Add(Me.TxtPortNumber)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.TxtServer)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.ChkAutoConnect)
        Me.GroupBox2.Controls.Add(Me.ChkConnectLocal)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.GroupBox2.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(400, 200)
        Me.GroupBox2.TabIndex = 0
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Connection Options"
        '
        'Label15
        '
        Me.Label15.Location = New System.Drawing.Point(16, 104)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(232, 16)
        Me.Label15.TabIndex = 9
        Me.Label15.Text = "Connection Username:"
        '
        'Label14
        '
        Me.Label14.Location = New System.Drawing.Point(16, 144)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(232, 16)
        Me.Label14.TabIndex = 11
        Me.Label14.Text = "Connection Password:"
        '
        'TxtPassword
        '
        Me.TxtPassword.Location = New System.Drawing.Point(16, 160)
        Me.TxtPassword.Name = "TxtPassword"
        Me.TxtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TxtPassword.Size = New System.Drawing.Size(216, 20)
        Me.TxtPassword.TabIndex = 12
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(240, 64)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(136, 16)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "Auto Connect retry timer:"
        '
        'TxtAutoConnectTimeout
        '
        Me.TxtAutoConnectTimeout.Location = New System.Drawing.Point(240, 80)
        Me.TxtAutoConnectTimeout.Name = "TxtAutoConnectTimeout"
        Me.TxtAutoConnectTimeout.Size = New System.Drawing.Size(64, 20)
        Me.TxtAutoConnectTimeout.TabIndex = 7
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(240, 24)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(32, 16)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Port:"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(232, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "HomeSeer server name or IP address:"
        '
        'ChkAutoConnect
        '
        Me.ChkAutoConnect.Location = New System.Drawing.Point(120, 72)
        Me.ChkAutoConnect.Name = "ChkAutoConnect"
        Me.ChkAutoConnect.Size = New System.Drawing.Size(96, 24)
        Me.ChkAutoConnect.TabIndex = 6
        Me.ChkAutoConnect.Text = "Auto Connect"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(307, 86)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(56, 16)
        Me.Label7.TabIndex = 8
        Me.Label7.Text = "(seconds)"
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage2.Controls.Add(Me.GroupBox6)
        Me.TabPage2.Controls.Add(Me.GroupBox1)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(416, 366)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Audio Output/Text-To-Speech"
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.AudioOutputCB)
        Me.GroupBox6.Controls.Add(Me.Label3)
        Me.GroupBox6.Location = New System.Drawing.Point(7, 9)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(400, 100)
        Me.GroupBox6.TabIndex = 1
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Audio Output Device"
        '
        'AudioOutputCB
        '
        Me.AudioOutputCB.Location = New System.Drawing.Point(13, 47)
        Me.AudioOutputCB.Name = "AudioOutputCB"
        Me.AudioOutputCB.Size = New System.Drawing.Size(264, 21)
        Me.AudioOutputCB.TabIndex = 4
        Me.AudioOutputCB.Text = "AudioOutputCB"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(13, 31)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(264, 16)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Sound Device (Usually a WAV audio device)"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.ChkSpeakBalloon)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.VolSlider)
        Me.GroupBox1.Controls.Add(Me.VoiceCB)
        Me.GroupBox1.Controls.Add(Me.btnTTSTest)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.RateSldr)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.GroupBox1.Location = New System.Drawing.Point(7, 117)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(400, 216)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Text-to-Speech (TTS) Options"
        '
        'ChkSpeakBalloon
        '
        Me.ChkSpeakBalloon.Location = New System.Drawing.Point(16, 162)
        Me.ChkSpeakBalloon.Name = "ChkSpeakBalloon"
        Me.ChkSpeakBalloon.Size = New System.Drawing.Size(256, 16)
        Me.ChkSpeakBalloon.TabIndex = 9
        Me.ChkSpeakBalloon.Text = "Show speak phrases in tray icon balloon"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(320, 24)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(48, 16)
        Me.Label8.TabIndex = 1
        Me.Label8.Text = "Volume"
        '
        'VolSlider
        '
        Me.VolSlider.BackColor = System.Drawing.SystemColors.Control
        Me.VolSlider.Location = New System.Drawing.Point(318, 43)
        Me.VolSlider.Maximum = 100
        Me.VolSlider.Name = "VolSlider"
        Me.VolSlider.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.VolSlider.Size = New System.Drawing.Size(42, 144)
        Me.VolSlider.SmallChange = 5
        Me.VolSlider.TabIndex = 8
        Me.VolSlider.TickFrequency = 5
        '
        'VoiceCB
        '
        Me.VoiceCB.Location = New System.Drawing.Point(16, 58)
        Me.VoiceCB.Name = "VoiceCB"
        Me.VoiceCB.Size = New System.Drawing.Size(264, 21)
        Me.VoiceCB.TabIndex = 4
        Me.VoiceCB.Text = "VoiceCB"
        '
        'btnTTSTest
        '
        Me.btnTTSTest.Location = New System.Drawing.Point(224, 106)
        Me.btnTTSTest.Name = "btnTTSTest"
        Me.btnTTSTest.Size = New System.Drawing.Size(56, 24)
        Me.btnTTSTest.TabIndex = 7
        Me.btnTTSTest.Text = "Sample"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(16, 90)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(192, 16)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "TTS Speed Selection"
        '
        'RateSldr
        '
        Me.RateSldr.BackColor = System.Drawing.SystemColors.Control
        Me.RateSldr.Location = New System.Drawing.Point(8, 106)
        Me.RateSldr.Name = "RateSldr"
        Me.RateSldr.Size = New System.Drawing.Size(208, 42)
        Me.RateSldr.TabIndex = 6
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(16, 42)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(264, 16)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "TTS Voice Selection"
        '
        'TabPage3
        '
        Me.TabPage3.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage3.Controls.Add(Me.frmvr)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(416, 366)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Voice Recognition"
        '
        'frmvr
        '
        Me.frmvr.Controls.Add(Me.Label18)
        Me.frmvr.Controls.Add(Me.Label17)
        Me.frmvr.Controls.Add(Me.NoPhrase)
        Me.frmvr.Controls.Add(Me.YesPhrase)
        Me.frmvr.Controls.Add(Me.txtDoNotUnderstand)
        Me.frmvr.Controls.Add(Me.Label16)
        Me.frmvr.Controls.Add(Me.TxtCommandTimeout)
        Me.frmvr.Controls.Add(Me.Label13)
        Me.frmvr.Controls.Add(Me.TxtIgnoreAckPhrase)
        Me.frmvr.Controls.Add(Me.Label12)
        Me.frmvr.Controls.Add(Me.TxtIgnorePhrase)
        Me.frmvr.Controls.Add(Me.Label11)
        Me.frmvr.Controls.Add(Me.TxtAttentionAckPhrase)
        Me.frmvr.Controls.Add(Me.Label10)
        Me.frmvr.Controls.Add(Me.TxtAttentionPhrase)
        Me.frmvr.Controls.Add(Me.Label9)
        Me.frmvr.Controls.Add(Me.ChkVREnabled)
        Me.frmvr.Controls.Add(Me.ChkSpeakFalseVR)
        Me.frmvr.Location = New System.Drawing.Point(8, 8)
        Me.frmvr.Name = "frmvr"
        Me.frmvr.Size = New System.Drawing.Size(400, 312)
        Me.frmvr.TabIndex = 0
        Me.frmvr.TabStop = False
        Me.frmvr.Text = "Voice Recognition Options"
        '
        'Label18
        '
        Me.Label18.Location = New System.Drawing.Point(222, 97)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(108, 16)
        Me.Label18.TabIndex = 17
        Me.Label18.Text = "No Phrase:"
        '
        'Label17
        '
        Me.Label17.Location = New System.Drawing.Point(222, 57)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(134, 16)
        Me.Label17.TabIndex = 16
        Me.Label17.Text = "Yes Phrase:"
        '
        'NoPhrase
        '
        Me.NoPhrase.Location = New System.Drawing.Point(220, 113)
        Me.NoPhrase.Name = "NoPhrase"
        Me.NoPhrase.Size = New System.Drawing.Size(172, 20)
        Me.NoPhrase.TabIndex = 15
        '
        'YesPhrase
        '
        Me.YesPhrase.Location = New System.Drawing.Point(222, 73)
        Me.YesPhrase.Name = "YesPhrase"
        Me.YesPhrase.Size = New System.Drawing.Size(172, 20)
        Me.YesPhrase.TabIndex = 14
        '
        'txtDoNotUnderstand
        '
        Me.txtDoNotUnderstand.Location = New System.Drawing.Point(8, 234)
        Me.txtDoNotUnderstand.Name = "txtDoNotUnderstand"
        Me.txtDoNotUnderstand.Size = New System.Drawing.Size(195, 20)
        Me.txtDoNotUnderstand.TabIndex = 13
        '
        'Label16
        '
        Me.Label16.Location = New System.Drawing.Point(8, 218)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(208, 16)
        Me.Label16.TabIndex = 12
        Me.Label16.Text = "Phrase to speak when not understood:"
        '
        'TxtCommandTimeout
        '
        Me.TxtCommandTimeout.Location = New System.Drawing.Point(260, 274)
        Me.TxtCommandTimeout.Name = "TxtCommandTimeout"
        Me.TxtCommandTimeout.Size = New System.Drawing.Size(40, 20)
        Me.TxtCommandTimeout.TabIndex = 11
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(6, 277)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(224, 32)
        Me.Label13.TabIndex = 10
        Me.Label13.Text = "Timeout for listening for commands (seconds):"
        '
        'TxtIgnoreAckPhrase
        '
        Me.TxtIgnoreAckPhrase.Location = New System.Drawing.Point(8, 193)
        Me.TxtIgnoreAckPhrase.Name = "TxtIgnoreAckPhrase"
        Me.TxtIgnoreAckPhrase.Size = New System.Drawing.Size(195, 20)
        Me.TxtIgnoreAckPhrase.TabIndex = 9
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(8, 177)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(208, 16)
        Me.Label12.TabIndex = 8
        Me.Label12.Text = "Ignore Acknowledge Phrase:"
        '
        'TxtIgnorePhrase
        '
        Me.TxtIgnorePhrase.Location = New System.Drawing.Point(8, 153)
        Me.TxtIgnorePhrase.Name = "TxtIgnorePhrase"
        Me.TxtIgnorePhrase.Size = New System.Drawing.Size(195, 20)
        Me.TxtIgnorePhrase.TabIndex = 7
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(8, 137)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(208, 16)
        Me.Label11.TabIndex = 6
        Me.Label11.Text = "Ignore Phrase:"
        '
        'TxtAttentionAckPhrase
        '
        Me.TxtAttentionAckPhrase.Location = New System.Drawing.Point(8, 113)
        Me.TxtAttentionAckPhrase.Name = "TxtAttentionAckPhrase"
        Me.TxtAttentionAckPhrase.Size = New System.Drawing.Size(195, 20)
        Me.TxtAttentionAckPhrase.TabIndex = 5
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(8, 97)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(208, 24)
        Me.Label10.TabIndex = 4
        Me.Label10.Text = "Attention Acknowledge Phrase:"
        '
        'TxtAttentionPhrase
        '
        Me.TxtAttentionPhrase.Location = New System.Drawing.Point(8, 73)
        Me.TxtAttentionPhrase.Name = "TxtAttentionPhrase"
        Me.TxtAttentionPhrase.Size = New System.Drawing.Size(195, 20)
        Me.TxtAttentionPhrase.TabIndex = 3
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(8, 57)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(208, 16)
        Me.Label9.TabIndex = 2
        Me.Label9.Text = "Attention Phrase:"
        '
        'ChkVREnabled
        '
        Me.ChkVREnabled.Location = New System.Drawing.Point(16, 24)
        Me.ChkVREnabled.Name = "ChkVREnabled"
        Me.ChkVREnabled.Size = New System.Drawing.Size(96, 16)
        Me.ChkVREnabled.TabIndex = 0
        Me.ChkVREnabled.Text = "Enabled"
        '
        'ChkSpeakFalseVR
        '
        Me.ChkSpeakFalseVR.Location = New System.Drawing.Point(148, 8)
        Me.ChkSpeakFalseVR.Name = "ChkSpeakFalseVR"
        Me.ChkSpeakFalseVR.Size = New System.Drawing.Size(152, 48)
        Me.ChkSpeakFalseVR.TabIndex = 1
        Me.ChkSpeakFalseVR.Text = "Speak when a command is not understood"
        '
        'TabPlugins
        '
        Me.TabPlugins.BackColor = System.Drawing.SystemColors.Control
        Me.TabPlugins.Controls.Add(Me.GroupBoxSelectedPlugIns)
        Me.TabPlugins.Controls.Add(Me.GroupPluginsSelect)
        Me.TabPlugins.Location = New System.Drawing.Point(4, 22)
        Me.TabPlugins.Name = "TabPlugins"
        Me.TabPlugins.Size = New System.Drawing.Size(416, 366)
        Me.TabPlugins.TabIndex = 3
        Me.TabPlugins.Text = "Plug-Ins"
        '
        'GroupBoxSelectedPlugIns
        '
        Me.GroupBoxSelectedPlugIns.Controls.Add(Me.ButtonRemove)
        Me.GroupBoxSelectedPlugIns.Controls.Add(Me.ListBoxPlugins)
        Me.GroupBoxSelectedPlugIns.Location = New System.Drawing.Point(8, 109)
        Me.GroupBoxSelectedPlugIns.Name = "GroupBoxSelectedPlugIns"
        Me.GroupBoxSelectedPlugIns.Size = New System.Drawing.Size(400, 243)
        Me.GroupBoxSelectedPlugIns.TabIndex = 1
        Me.GroupBoxSelectedPlugIns.TabStop = False
        Me.GroupBoxSelectedPlugIns.Text = "Selected Plug-Ins"
        '
        'ButtonRemove
        '
        Me.ButtonRemove.Location = New System.Drawing.Point(16, 208)
        Me.ButtonRemove.Name = "ButtonRemove"
        Me.ButtonRemove.Size = New System.Drawing.Size(74, 22)
        Me.ButtonRemove.TabIndex = 1
        Me.ButtonRemove.Text = "Remove"
        '
        'ListBoxPlugins
        '
        Me.ListBoxPlugins.Location = New System.Drawing.Point(16, 23)
        Me.ListBoxPlugins.Name = "ListBoxPlugins"
        Me.ListBoxPlugins.Size = New System.Drawing.Size(368, 173)
        Me.ListBoxPlugins.TabIndex = 0
        '
        'GroupPluginsSelect
        '
        Me.GroupPluginsSelect.Controls.Add(Me.ButtonAdd)
        Me.GroupPluginsSelect.Controls.Add(Me.CmbPlugins)
        Me.GroupPluginsSelect.Location = New System.Drawing.Point(8, 8)
        Me.GroupPluginsSelect.Name = "GroupPluginsSelect"
        Me.GroupPluginsSelect.Size = New System.Drawing.Size(400, 96)
        Me.GroupPluginsSelect.TabIndex = 0
        Me.GroupPluginsSelect.TabStop = False
        Me.GroupPluginsSelect.Text = "Available Plug-Ins"
        '
        'ButtonAdd
        '
        Me.ButtonAdd.Location = New System.Drawing.Point(288, 40)
        Me.ButtonAdd.Name = "ButtonAdd"
        Me.ButtonAdd.Size = New System.Drawing.Size(74, 22)
        Me.ButtonAdd.TabIndex = 1
        Me.ButtonAdd.Text = "Add"
        '
        'CmbPlugins
        '
        Me.CmbPlugins.Location = New System.Drawing.Point(32, 40)
        Me.CmbPlugins.Name = "CmbPlugins"
        Me.CmbPlugins.Size = New System.Drawing.Size(219, 21)
        Me.CmbPlugins.TabIndex = 0
        '
        'FrmOptions
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(442, 448)
        Me.Controls.Add(Me.Tab1)
        Me.Controls.Add(Me.ButOK)
        Me.Controls.Add(Me.ButCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmOptions"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Speaker Options"
        Me.Tab1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.VolSlider, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RateSldr, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        Me.frmvr.ResumeLayout(False)
        Me.frmvr.PerformLayout()
        Me.TabPlugins.ResumeLayout(False)
        Me.GroupBoxSelectedPlugIns.ResumeLayout(False)
        Me.GroupPluginsSelect.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ButCancel As System.Windows.Forms.Button
    Friend WithEvents ButOK As System.Windows.Forms.Button
    Friend WithEvents Tab1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TxtAutoConnectTimeout As System.Windows.Forms.TextBox
    Friend WithEvents TxtPortNumber As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TxtServer As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ChkAutoConnect As System.Windows.Forms.CheckBox
    Friend WithEvents ChkConnectLocal As System.Windows.Forms.CheckBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents frmvr As System.Windows.Forms.GroupBox
    Friend WithEvents TxtCommandTimeout As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents TxtIgnoreAckPhrase As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents TxtIgnorePhrase As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents TxtAttentionAckPhrase As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents TxtAttentionPhrase As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents ChkVREnabled As System.Windows.Forms.CheckBox
    Friend WithEvents ChkSpeakFalseVR As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents ChkSpeakBalloon As System.Windows.Forms.CheckBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents VolSlider As System.Windows.Forms.TrackBar
    Friend WithEvents VoiceCB As System.Windows.Forms.ComboBox
    Friend WithEvents btnTTSTest As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents RateSldr As System.Windows.Forms.TrackBar
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents chkStartMinimized As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents lblInstName As System.Windows.Forms.Label
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents LblHostName As System.Windows.Forms.Label
    Friend WithEvents GroupPluginsSelect As System.Windows.Forms.GroupBox
    Friend WithEvents CmbPlugins As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBoxSelectedPlugIns As System.Windows.Forms.GroupBox
    Friend WithEvents ListBoxPlugins As System.Windows.Forms.ListBox
    Friend WithEvents ButtonRemove As System.Windows.Forms.Button
    Friend WithEvents ButtonAdd As System.Windows.Forms.Button
    Friend WithEvents TabPlugins As System.Windows.Forms.TabPage
    Friend WithEvents TxtPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents TxtUser As System.Windows.Forms.TextBox
End Class
