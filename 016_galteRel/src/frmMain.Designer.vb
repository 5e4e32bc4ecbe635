<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.lblIpAddress = New System.Windows.Forms.Label()
        Me.tmrStartup = New System.Windows.Forms.Timer(Me.components)
        Me.lblMessages = New System.Windows.Forms.Label()
        Me.cboLocation1 = New System.Windows.Forms.ComboBox()
        Me.cboLocation2 = New System.Windows.Forms.ComboBox()
        Me.cboName = New System.Windows.Forms.ComboBox()
        Me.pnlDeviceInfo = New System.Windows.Forms.Panel()
        Me.picControlUse = New System.Windows.Forms.PictureBox()
        Me.lstControlUse = New System.Windows.Forms.ListBox()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.picMisc = New System.Windows.Forms.PictureBox()
        Me.picDeviceType = New System.Windows.Forms.PictureBox()
        Me.lblDeviceTypeDeviceInfo = New System.Windows.Forms.Label()
        Me.lblInterface = New System.Windows.Forms.Label()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.txtScriptEntryPoint = New System.Windows.Forms.TextBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.btnRunScript = New System.Windows.Forms.Button()
        Me.txtScriptParms = New System.Windows.Forms.TextBox()
        Me.txtScriptName = New System.Windows.Forms.TextBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.lstMisc = New System.Windows.Forms.ListBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.btnEvent = New System.Windows.Forms.Button()
        Me.cboEvents = New System.Windows.Forms.ComboBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.grdRelationships = New System.Windows.Forms.DataGridView()
        Me.colNode = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDevRef = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDisplay = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.lblCAPIStatus = New System.Windows.Forms.Label()
        Me.picCAPIStatus = New System.Windows.Forms.PictureBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.grdCapi = New System.Windows.Forms.DataGridView()
        Me.colCopy = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colExecute = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.colValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLabel = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lblDeviceInfo = New System.Windows.Forms.Label()
        Me.lblDeviceSubType = New System.Windows.Forms.Label()
        Me.lblDeviceType = New System.Windows.Forms.Label()
        Me.lblDeviceApi = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.label45 = New System.Windows.Forms.Label()
        Me.picDeviceLastChange = New System.Windows.Forms.PictureBox()
        Me.picDeviceDateTime = New System.Windows.Forms.PictureBox()
        Me.picDeviceTime = New System.Windows.Forms.PictureBox()
        Me.lblDeviceLastChange = New System.Windows.Forms.Label()
        Me.lblDeviceDateTime = New System.Windows.Forms.Label()
        Me.lblDeviceTime = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.lstVsPairs = New System.Windows.Forms.ListBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.picDevRef = New System.Windows.Forms.PictureBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblDevRef = New System.Windows.Forms.Label()
        Me.txtString = New System.Windows.Forms.TextBox()
        Me.picString = New System.Windows.Forms.PictureBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.picCode = New System.Windows.Forms.PictureBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.lblCode = New System.Windows.Forms.Label()
        Me.picAddress = New System.Windows.Forms.PictureBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblAddress = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.picStatus = New System.Windows.Forms.PictureBox()
        Me.picValue = New System.Windows.Forms.PictureBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblValue = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.lblClipBoard = New System.Windows.Forms.Label()
        Me.lblClipLabel = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.radUseName = New System.Windows.Forms.RadioButton()
        Me.radUseDevRef = New System.Windows.Forms.RadioButton()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.txtHs3Object = New System.Windows.Forms.TextBox()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.tmrChangeDevice = New System.Windows.Forms.Timer(Me.components)
        Me.lblLocation2 = New System.Windows.Forms.Label()
        Me.lblLocation = New System.Windows.Forms.Label()
        Me.lblName = New System.Windows.Forms.Label()
        Me.tipDebugFile = New System.Windows.Forms.ToolTip(Me.components)
        Me.tipDeviceInfo = New System.Windows.Forms.ToolTip(Me.components)
        Me.DataGridViewImageColumn1 = New System.Windows.Forms.DataGridViewImageColumn()
        Me.picGridIcon = New System.Windows.Forms.PictureBox()
        Me.picCopy = New System.Windows.Forms.PictureBox()
        Me.TTonBridIcon = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlDeviceInfo.SuspendLayout()
        CType(Me.picControlUse, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picMisc, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picDeviceType, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdRelationships, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picCAPIStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdCapi, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picDeviceLastChange, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picDeviceDateTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picDeviceTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picDevRef, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picString, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picCode, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picAddress, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picValue, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.picGridIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picCopy, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblIpAddress
        '
        Me.lblIpAddress.AutoSize = True
        Me.lblIpAddress.Location = New System.Drawing.Point(386, 12)
        Me.lblIpAddress.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblIpAddress.Name = "lblIpAddress"
        Me.lblIpAddress.Size = New System.Drawing.Size(82, 25)
        Me.lblIpAddress.TabIndex = 4
        Me.lblIpAddress.Text = "IP Addr"
        '
        'tmrStartup
        '
        '
        'lblMessages
        '
        Me.lblMessages.AutoSize = True
        Me.lblMessages.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessages.Location = New System.Drawing.Point(718, 6)
        Me.lblMessages.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblMessages.Name = "lblMessages"
        Me.lblMessages.Size = New System.Drawing.Size(146, 31)
        Me.lblMessages.TabIndex = 5
        Me.lblMessages.Text = "Messages"
        '
        'cboLocation1
        '
        Me.cboLocation1.FormattingEnabled = True
        Me.cboLocation1.Location = New System.Drawing.Point(566, 192)
        Me.cboLocation1.Margin = New System.Windows.Forms.Padding(6)
        Me.cboLocation1.Name = "cboLocation1"
        Me.cboLocation1.Size = New System.Drawing.Size(382, 33)
        Me.cboLocation1.TabIndex = 7
        '
        'cboLocation2
        '
        Me.cboLocation2.FormattingEnabled = True
        Me.cboLocation2.Location = New System.Drawing.Point(224, 192)
        Me.cboLocation2.Margin = New System.Windows.Forms.Padding(6)
        Me.cboLocation2.Name = "cboLocation2"
        Me.cboLocation2.Size = New System.Drawing.Size(332, 33)
        Me.cboLocation2.TabIndex = 8
        '
        'cboName
        '
        Me.cboName.FormattingEnabled = True
        Me.cboName.Location = New System.Drawing.Point(960, 192)
        Me.cboName.Margin = New System.Windows.Forms.Padding(6)
        Me.cboName.Name = "cboName"
        Me.cboName.Size = New System.Drawing.Size(496, 33)
        Me.cboName.TabIndex = 9
        '
        'pnlDeviceInfo
        '
        Me.pnlDeviceInfo.Controls.Add(Me.picControlUse)
        Me.pnlDeviceInfo.Controls.Add(Me.lstControlUse)
        Me.pnlDeviceInfo.Controls.Add(Me.Label26)
        Me.pnlDeviceInfo.Controls.Add(Me.picMisc)
        Me.pnlDeviceInfo.Controls.Add(Me.picDeviceType)
        Me.pnlDeviceInfo.Controls.Add(Me.lblDeviceTypeDeviceInfo)
        Me.pnlDeviceInfo.Controls.Add(Me.lblInterface)
        Me.pnlDeviceInfo.Controls.Add(Me.Label25)
        Me.pnlDeviceInfo.Controls.Add(Me.Label24)
        Me.pnlDeviceInfo.Controls.Add(Me.txtScriptEntryPoint)
        Me.pnlDeviceInfo.Controls.Add(Me.Label23)
        Me.pnlDeviceInfo.Controls.Add(Me.Label22)
        Me.pnlDeviceInfo.Controls.Add(Me.btnRunScript)
        Me.pnlDeviceInfo.Controls.Add(Me.txtScriptParms)
        Me.pnlDeviceInfo.Controls.Add(Me.txtScriptName)
        Me.pnlDeviceInfo.Controls.Add(Me.Label20)
        Me.pnlDeviceInfo.Controls.Add(Me.lstMisc)
        Me.pnlDeviceInfo.Controls.Add(Me.Label19)
        Me.pnlDeviceInfo.Controls.Add(Me.btnEvent)
        Me.pnlDeviceInfo.Controls.Add(Me.cboEvents)
        Me.pnlDeviceInfo.Controls.Add(Me.Label18)
        Me.pnlDeviceInfo.Controls.Add(Me.grdRelationships)
        Me.pnlDeviceInfo.Controls.Add(Me.lblCAPIStatus)
        Me.pnlDeviceInfo.Controls.Add(Me.picCAPIStatus)
        Me.pnlDeviceInfo.Controls.Add(Me.Label13)
        Me.pnlDeviceInfo.Controls.Add(Me.Label14)
        Me.pnlDeviceInfo.Controls.Add(Me.Label12)
        Me.pnlDeviceInfo.Controls.Add(Me.grdCapi)
        Me.pnlDeviceInfo.Controls.Add(Me.lblDeviceInfo)
        Me.pnlDeviceInfo.Controls.Add(Me.lblDeviceSubType)
        Me.pnlDeviceInfo.Controls.Add(Me.lblDeviceType)
        Me.pnlDeviceInfo.Controls.Add(Me.lblDeviceApi)
        Me.pnlDeviceInfo.Controls.Add(Me.Label15)
        Me.pnlDeviceInfo.Controls.Add(Me.Label16)
        Me.pnlDeviceInfo.Controls.Add(Me.label45)
        Me.pnlDeviceInfo.Controls.Add(Me.picDeviceLastChange)
        Me.pnlDeviceInfo.Controls.Add(Me.picDeviceDateTime)
        Me.pnlDeviceInfo.Controls.Add(Me.picDeviceTime)
        Me.pnlDeviceInfo.Controls.Add(Me.lblDeviceLastChange)
        Me.pnlDeviceInfo.Controls.Add(Me.lblDeviceDateTime)
        Me.pnlDeviceInfo.Controls.Add(Me.lblDeviceTime)
        Me.pnlDeviceInfo.Controls.Add(Me.Label11)
        Me.pnlDeviceInfo.Controls.Add(Me.Label10)
        Me.pnlDeviceInfo.Controls.Add(Me.Label9)
        Me.pnlDeviceInfo.Controls.Add(Me.lstVsPairs)
        Me.pnlDeviceInfo.Controls.Add(Me.Label8)
        Me.pnlDeviceInfo.Controls.Add(Me.picDevRef)
        Me.pnlDeviceInfo.Controls.Add(Me.Label3)
        Me.pnlDeviceInfo.Controls.Add(Me.lblDevRef)
        Me.pnlDeviceInfo.Controls.Add(Me.txtString)
        Me.pnlDeviceInfo.Controls.Add(Me.picString)
        Me.pnlDeviceInfo.Controls.Add(Me.Label7)
        Me.pnlDeviceInfo.Controls.Add(Me.picCode)
        Me.pnlDeviceInfo.Controls.Add(Me.Label6)
        Me.pnlDeviceInfo.Controls.Add(Me.lblCode)
        Me.pnlDeviceInfo.Controls.Add(Me.picAddress)
        Me.pnlDeviceInfo.Controls.Add(Me.Label5)
        Me.pnlDeviceInfo.Controls.Add(Me.lblAddress)
        Me.pnlDeviceInfo.Controls.Add(Me.lblStatus)
        Me.pnlDeviceInfo.Controls.Add(Me.Label4)
        Me.pnlDeviceInfo.Controls.Add(Me.picStatus)
        Me.pnlDeviceInfo.Controls.Add(Me.picValue)
        Me.pnlDeviceInfo.Controls.Add(Me.Label2)
        Me.pnlDeviceInfo.Controls.Add(Me.lblValue)
        Me.pnlDeviceInfo.Location = New System.Drawing.Point(22, 236)
        Me.pnlDeviceInfo.Margin = New System.Windows.Forms.Padding(6)
        Me.pnlDeviceInfo.Name = "pnlDeviceInfo"
        Me.pnlDeviceInfo.Size = New System.Drawing.Size(1542, 869)
        Me.pnlDeviceInfo.TabIndex = 10
        '
        'picControlUse
        '
        Me.picControlUse.Image = CType(resources.GetObject("picControlUse.Image"), System.Drawing.Image)
        Me.picControlUse.Location = New System.Drawing.Point(399, 625)
        Me.picControlUse.Margin = New System.Windows.Forms.Padding(6)
        Me.picControlUse.Name = "picControlUse"
        Me.picControlUse.Size = New System.Drawing.Size(64, 42)
        Me.picControlUse.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picControlUse.TabIndex = 87
        Me.picControlUse.TabStop = False
        '
        'lstControlUse
        '
        Me.lstControlUse.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lstControlUse.FormattingEnabled = True
        Me.lstControlUse.ItemHeight = 25
        Me.lstControlUse.Location = New System.Drawing.Point(465, 625)
        Me.lstControlUse.Name = "lstControlUse"
        Me.lstControlUse.Size = New System.Drawing.Size(270, 77)
        Me.lstControlUse.TabIndex = 86
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.875!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label26.Location = New System.Drawing.Point(465, 598)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(188, 25)
        Me.Label26.TabIndex = 85
        Me.Label26.Text = "CAPI ControlUse"
        '
        'picMisc
        '
        Me.picMisc.Image = CType(resources.GetObject("picMisc.Image"), System.Drawing.Image)
        Me.picMisc.Location = New System.Drawing.Point(18, 625)
        Me.picMisc.Margin = New System.Windows.Forms.Padding(6)
        Me.picMisc.Name = "picMisc"
        Me.picMisc.Size = New System.Drawing.Size(64, 42)
        Me.picMisc.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picMisc.TabIndex = 84
        Me.picMisc.TabStop = False
        '
        'picDeviceType
        '
        Me.picDeviceType.Image = CType(resources.GetObject("picDeviceType.Image"), System.Drawing.Image)
        Me.picDeviceType.Location = New System.Drawing.Point(1044, 8)
        Me.picDeviceType.Margin = New System.Windows.Forms.Padding(6)
        Me.picDeviceType.Name = "picDeviceType"
        Me.picDeviceType.Size = New System.Drawing.Size(30, 27)
        Me.picDeviceType.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picDeviceType.TabIndex = 82
        Me.picDeviceType.TabStop = False
        Me.picDeviceType.Tag = " "
        '
        'lblDeviceTypeDeviceInfo
        '
        Me.lblDeviceTypeDeviceInfo.AutoSize = True
        Me.lblDeviceTypeDeviceInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDeviceTypeDeviceInfo.Location = New System.Drawing.Point(1074, 6)
        Me.lblDeviceTypeDeviceInfo.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblDeviceTypeDeviceInfo.Name = "lblDeviceTypeDeviceInfo"
        Me.lblDeviceTypeDeviceInfo.Size = New System.Drawing.Size(132, 26)
        Me.lblDeviceTypeDeviceInfo.TabIndex = 81
        Me.lblDeviceTypeDeviceInfo.Text = "DeviceType:"
        '
        'lblInterface
        '
        Me.lblInterface.AutoSize = True
        Me.lblInterface.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblInterface.Location = New System.Drawing.Point(778, 6)
        Me.lblInterface.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblInterface.Name = "lblInterface"
        Me.lblInterface.Size = New System.Drawing.Size(95, 25)
        Me.lblInterface.TabIndex = 80
        Me.lblInterface.Text = "Interface"
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label25.Location = New System.Drawing.Point(590, 6)
        Me.Label25.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(102, 26)
        Me.Label25.TabIndex = 79
        Me.Label25.Text = "Interface:"
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label24.Location = New System.Drawing.Point(270, 769)
        Me.Label24.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(130, 26)
        Me.Label24.TabIndex = 78
        Me.Label24.Tag = " "
        Me.Label24.Text = "Entry Point"
        '
        'txtScriptEntryPoint
        '
        Me.txtScriptEntryPoint.Location = New System.Drawing.Point(268, 798)
        Me.txtScriptEntryPoint.Margin = New System.Windows.Forms.Padding(6)
        Me.txtScriptEntryPoint.Name = "txtScriptEntryPoint"
        Me.txtScriptEntryPoint.Size = New System.Drawing.Size(138, 31)
        Me.txtScriptEntryPoint.TabIndex = 77
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label23.Location = New System.Drawing.Point(418, 769)
        Me.Label23.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(163, 26)
        Me.Label23.TabIndex = 76
        Me.Label23.Tag = " "
        Me.Label23.Text = "Script Params"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label22.Location = New System.Drawing.Point(18, 769)
        Me.Label22.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(144, 26)
        Me.Label22.TabIndex = 75
        Me.Label22.Tag = " "
        Me.Label22.Text = "Script Name"
        '
        'btnRunScript
        '
        Me.btnRunScript.Location = New System.Drawing.Point(644, 752)
        Me.btnRunScript.Margin = New System.Windows.Forms.Padding(6)
        Me.btnRunScript.Name = "btnRunScript"
        Me.btnRunScript.Size = New System.Drawing.Size(144, 42)
        Me.btnRunScript.TabIndex = 74
        Me.btnRunScript.Text = "Run Script"
        Me.btnRunScript.UseVisualStyleBackColor = True
        '
        'txtScriptParms
        '
        Me.txtScriptParms.Location = New System.Drawing.Point(420, 798)
        Me.txtScriptParms.Margin = New System.Windows.Forms.Padding(6)
        Me.txtScriptParms.Name = "txtScriptParms"
        Me.txtScriptParms.Size = New System.Drawing.Size(362, 31)
        Me.txtScriptParms.TabIndex = 73
        '
        'txtScriptName
        '
        Me.txtScriptName.Location = New System.Drawing.Point(18, 798)
        Me.txtScriptName.Margin = New System.Windows.Forms.Padding(6)
        Me.txtScriptName.Name = "txtScriptName"
        Me.txtScriptName.Size = New System.Drawing.Size(236, 31)
        Me.txtScriptName.TabIndex = 72
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label20.Location = New System.Drawing.Point(19, 600)
        Me.Label20.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(61, 26)
        Me.Label20.TabIndex = 70
        Me.Label20.Tag = " "
        Me.Label20.Text = "Misc"
        '
        'lstMisc
        '
        Me.lstMisc.FormattingEnabled = True
        Me.lstMisc.ItemHeight = 25
        Me.lstMisc.Location = New System.Drawing.Point(92, 604)
        Me.lstMisc.Margin = New System.Windows.Forms.Padding(6)
        Me.lstMisc.Name = "lstMisc"
        Me.lstMisc.ScrollAlwaysVisible = True
        Me.lstMisc.Size = New System.Drawing.Size(274, 79)
        Me.lstMisc.TabIndex = 69
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label19.Location = New System.Drawing.Point(12, 722)
        Me.Label19.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(85, 26)
        Me.Label19.TabIndex = 66
        Me.Label19.Tag = " "
        Me.Label19.Text = "Events"
        '
        'btnEvent
        '
        Me.btnEvent.Location = New System.Drawing.Point(514, 716)
        Me.btnEvent.Margin = New System.Windows.Forms.Padding(6)
        Me.btnEvent.Name = "btnEvent"
        Me.btnEvent.Size = New System.Drawing.Size(104, 42)
        Me.btnEvent.TabIndex = 65
        Me.btnEvent.Text = "Trigger"
        Me.btnEvent.UseVisualStyleBackColor = True
        '
        'cboEvents
        '
        Me.cboEvents.FormattingEnabled = True
        Me.cboEvents.Location = New System.Drawing.Point(116, 716)
        Me.cboEvents.Margin = New System.Windows.Forms.Padding(6)
        Me.cboEvents.Name = "cboEvents"
        Me.cboEvents.Size = New System.Drawing.Size(382, 33)
        Me.cboEvents.TabIndex = 64
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label18.Location = New System.Drawing.Point(1058, 531)
        Me.Label18.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(156, 26)
        Me.Label18.TabIndex = 63
        Me.Label18.Tag = " "
        Me.Label18.Text = "Relationships"
        '
        'grdRelationships
        '
        Me.grdRelationships.AllowUserToAddRows = False
        Me.grdRelationships.AllowUserToDeleteRows = False
        Me.grdRelationships.AllowUserToResizeColumns = False
        Me.grdRelationships.AllowUserToResizeRows = False
        Me.grdRelationships.BackgroundColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdRelationships.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.grdRelationships.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdRelationships.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colNode, Me.colDevRef, Me.colName, Me.colDisplay})
        Me.grdRelationships.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.grdRelationships.Location = New System.Drawing.Point(800, 556)
        Me.grdRelationships.Margin = New System.Windows.Forms.Padding(6)
        Me.grdRelationships.Name = "grdRelationships"
        Me.grdRelationships.ReadOnly = True
        Me.grdRelationships.RowHeadersVisible = False
        Me.grdRelationships.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.grdRelationships.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdRelationships.Size = New System.Drawing.Size(730, 288)
        Me.grdRelationships.TabIndex = 62
        '
        'colNode
        '
        Me.colNode.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.colNode.HeaderText = "Node"
        Me.colNode.Name = "colNode"
        Me.colNode.ReadOnly = True
        Me.colNode.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colNode.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colNode.Width = 75
        '
        'colDevRef
        '
        Me.colDevRef.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.colDevRef.HeaderText = "Ref"
        Me.colDevRef.Name = "colDevRef"
        Me.colDevRef.ReadOnly = True
        Me.colDevRef.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colDevRef.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colDevRef.Width = 40
        '
        'colName
        '
        Me.colName.HeaderText = "Device Name"
        Me.colName.Name = "colName"
        Me.colName.ReadOnly = True
        Me.colName.Width = 185
        '
        'colDisplay
        '
        Me.colDisplay.HeaderText = "Display"
        Me.colDisplay.Name = "colDisplay"
        Me.colDisplay.ReadOnly = True
        Me.colDisplay.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colDisplay.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.colDisplay.Width = 47
        '
        'lblCAPIStatus
        '
        Me.lblCAPIStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblCAPIStatus.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblCAPIStatus.Location = New System.Drawing.Point(834, 150)
        Me.lblCAPIStatus.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblCAPIStatus.Name = "lblCAPIStatus"
        Me.lblCAPIStatus.Size = New System.Drawing.Size(232, 140)
        Me.lblCAPIStatus.TabIndex = 61
        Me.lblCAPIStatus.Text = "status"
        '
        'picCAPIStatus
        '
        Me.picCAPIStatus.Image = CType(resources.GetObject("picCAPIStatus.Image"), System.Drawing.Image)
        Me.picCAPIStatus.Location = New System.Drawing.Point(770, 127)
        Me.picCAPIStatus.Margin = New System.Windows.Forms.Padding(6)
        Me.picCAPIStatus.Name = "picCAPIStatus"
        Me.picCAPIStatus.Size = New System.Drawing.Size(64, 42)
        Me.picCAPIStatus.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picCAPIStatus.TabIndex = 60
        Me.picCAPIStatus.TabStop = False
        Me.picCAPIStatus.Tag = " "
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.Location = New System.Drawing.Point(832, 125)
        Me.Label13.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(132, 26)
        Me.Label13.TabIndex = 59
        Me.Label13.Tag = "           "
        Me.Label13.Text = "CAPIStatus:"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.ForeColor = System.Drawing.Color.DodgerBlue
        Me.Label14.Location = New System.Drawing.Point(904, 135)
        Me.Label14.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(64, 25)
        Me.Label14.TabIndex = 58
        Me.Label14.Tag = "                "
        Me.Label14.Text = "value"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(30, 279)
        Me.Label12.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(157, 26)
        Me.Label12.TabIndex = 57
        Me.Label12.Tag = " "
        Me.Label12.Text = "CAPIControls"
        '
        'grdCapi
        '
        Me.grdCapi.AllowUserToAddRows = False
        Me.grdCapi.AllowUserToDeleteRows = False
        Me.grdCapi.AllowUserToResizeColumns = False
        Me.grdCapi.AllowUserToResizeRows = False
        Me.grdCapi.BackgroundColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdCapi.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grdCapi.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdCapi.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colCopy, Me.colExecute, Me.colValue, Me.colLabel})
        Me.grdCapi.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.grdCapi.Location = New System.Drawing.Point(6, 304)
        Me.grdCapi.Margin = New System.Windows.Forms.Padding(6)
        Me.grdCapi.Name = "grdCapi"
        Me.grdCapi.RowHeadersVisible = False
        Me.grdCapi.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.grdCapi.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdCapi.Size = New System.Drawing.Size(780, 288)
        Me.grdCapi.TabIndex = 56
        '
        'colCopy
        '
        Me.colCopy.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.colCopy.HeaderText = "Copy"
        Me.colCopy.Image = My.Resources.Resources.copy14
        Me.colCopy.Name = "colCopy"
        Me.colCopy.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colCopy.Width = 37
        '
        'colExecute
        '
        Me.colExecute.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.colExecute.HeaderText = "Execute"
        Me.colExecute.Name = "colExecute"
        Me.colExecute.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colExecute.Width = 60
        '
        'colValue
        '
        Me.colValue.HeaderText = "Value"
        Me.colValue.Name = "colValue"
        Me.colValue.Width = 75
        '
        'colLabel
        '
        Me.colLabel.HeaderText = "Label"
        Me.colLabel.Name = "colLabel"
        Me.colLabel.Width = 215
        '
        'lblDeviceInfo
        '
        Me.lblDeviceInfo.AutoSize = True
        Me.lblDeviceInfo.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblDeviceInfo.Location = New System.Drawing.Point(1202, 6)
        Me.lblDeviceInfo.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblDeviceInfo.Name = "lblDeviceInfo"
        Me.lblDeviceInfo.Size = New System.Drawing.Size(113, 25)
        Me.lblDeviceInfo.TabIndex = 55
        Me.lblDeviceInfo.Text = "DeviceInfo"
        '
        'lblDeviceSubType
        '
        Me.lblDeviceSubType.AutoSize = True
        Me.lblDeviceSubType.ForeColor = System.Drawing.Color.SaddleBrown
        Me.lblDeviceSubType.Location = New System.Drawing.Point(1202, 90)
        Me.lblDeviceSubType.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblDeviceSubType.Name = "lblDeviceSubType"
        Me.lblDeviceSubType.Size = New System.Drawing.Size(164, 25)
        Me.lblDeviceSubType.TabIndex = 54
        Me.lblDeviceSubType.Text = "DeviceSubType"
        '
        'lblDeviceType
        '
        Me.lblDeviceType.AutoSize = True
        Me.lblDeviceType.ForeColor = System.Drawing.Color.SaddleBrown
        Me.lblDeviceType.Location = New System.Drawing.Point(1202, 65)
        Me.lblDeviceType.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblDeviceType.Name = "lblDeviceType"
        Me.lblDeviceType.Size = New System.Drawing.Size(126, 25)
        Me.lblDeviceType.TabIndex = 53
        Me.lblDeviceType.Text = "DeviceType"
        '
        'lblDeviceApi
        '
        Me.lblDeviceApi.AutoSize = True
        Me.lblDeviceApi.ForeColor = System.Drawing.Color.SaddleBrown
        Me.lblDeviceApi.Location = New System.Drawing.Point(1202, 37)
        Me.lblDeviceApi.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblDeviceApi.Name = "lblDeviceApi"
        Me.lblDeviceApi.Size = New System.Drawing.Size(109, 25)
        Me.lblDeviceApi.TabIndex = 52
        Me.lblDeviceApi.Text = "DeviceApi"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.ForeColor = System.Drawing.Color.SaddleBrown
        Me.Label15.Location = New System.Drawing.Point(1100, 90)
        Me.Label15.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(111, 26)
        Me.Label15.TabIndex = 51
        Me.Label15.Text = "Sub-Type:"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.ForeColor = System.Drawing.Color.SaddleBrown
        Me.Label16.Location = New System.Drawing.Point(1142, 65)
        Me.Label16.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(65, 26)
        Me.Label16.TabIndex = 50
        Me.Label16.Text = "Type:"
        '
        'label45
        '
        Me.label45.AutoSize = True
        Me.label45.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.label45.ForeColor = System.Drawing.Color.SaddleBrown
        Me.label45.Location = New System.Drawing.Point(968, 37)
        Me.label45.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.label45.Name = "label45"
        Me.label45.Size = New System.Drawing.Size(241, 26)
        Me.label45.TabIndex = 49
        Me.label45.Text = "Device Type Info -  API:"
        '
        'picDeviceLastChange
        '
        Me.picDeviceLastChange.Image = CType(resources.GetObject("picDeviceLastChange.Image"), System.Drawing.Image)
        Me.picDeviceLastChange.Location = New System.Drawing.Point(554, 87)
        Me.picDeviceLastChange.Margin = New System.Windows.Forms.Padding(6)
        Me.picDeviceLastChange.Name = "picDeviceLastChange"
        Me.picDeviceLastChange.Size = New System.Drawing.Size(30, 27)
        Me.picDeviceLastChange.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picDeviceLastChange.TabIndex = 48
        Me.picDeviceLastChange.TabStop = False
        Me.picDeviceLastChange.Tag = " "
        '
        'picDeviceDateTime
        '
        Me.picDeviceDateTime.Image = CType(resources.GetObject("picDeviceDateTime.Image"), System.Drawing.Image)
        Me.picDeviceDateTime.Location = New System.Drawing.Point(554, 62)
        Me.picDeviceDateTime.Margin = New System.Windows.Forms.Padding(6)
        Me.picDeviceDateTime.Name = "picDeviceDateTime"
        Me.picDeviceDateTime.Size = New System.Drawing.Size(30, 27)
        Me.picDeviceDateTime.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picDeviceDateTime.TabIndex = 47
        Me.picDeviceDateTime.TabStop = False
        Me.picDeviceDateTime.Tag = " "
        '
        'picDeviceTime
        '
        Me.picDeviceTime.Image = CType(resources.GetObject("picDeviceTime.Image"), System.Drawing.Image)
        Me.picDeviceTime.Location = New System.Drawing.Point(554, 35)
        Me.picDeviceTime.Margin = New System.Windows.Forms.Padding(6)
        Me.picDeviceTime.Name = "picDeviceTime"
        Me.picDeviceTime.Size = New System.Drawing.Size(30, 27)
        Me.picDeviceTime.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picDeviceTime.TabIndex = 46
        Me.picDeviceTime.TabStop = False
        Me.picDeviceTime.Tag = " "
        '
        'lblDeviceLastChange
        '
        Me.lblDeviceLastChange.AutoSize = True
        Me.lblDeviceLastChange.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblDeviceLastChange.Location = New System.Drawing.Point(778, 88)
        Me.lblDeviceLastChange.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblDeviceLastChange.Name = "lblDeviceLastChange"
        Me.lblDeviceLastChange.Size = New System.Drawing.Size(194, 25)
        Me.lblDeviceLastChange.TabIndex = 45
        Me.lblDeviceLastChange.Text = "DeviceLastChange"
        '
        'lblDeviceDateTime
        '
        Me.lblDeviceDateTime.AutoSize = True
        Me.lblDeviceDateTime.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblDeviceDateTime.Location = New System.Drawing.Point(778, 63)
        Me.lblDeviceDateTime.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblDeviceDateTime.Name = "lblDeviceDateTime"
        Me.lblDeviceDateTime.Size = New System.Drawing.Size(170, 25)
        Me.lblDeviceDateTime.TabIndex = 44
        Me.lblDeviceDateTime.Text = "DeviceDateTime"
        '
        'lblDeviceTime
        '
        Me.lblDeviceTime.AutoSize = True
        Me.lblDeviceTime.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblDeviceTime.Location = New System.Drawing.Point(778, 35)
        Me.lblDeviceTime.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblDeviceTime.Name = "lblDeviceTime"
        Me.lblDeviceTime.Size = New System.Drawing.Size(125, 25)
        Me.lblDeviceTime.TabIndex = 43
        Me.lblDeviceTime.Text = "DeviceTime"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(590, 88)
        Me.Label11.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(202, 26)
        Me.Label11.TabIndex = 42
        Me.Label11.Text = "DeviceLastChange:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(590, 63)
        Me.Label10.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(179, 26)
        Me.Label10.TabIndex = 41
        Me.Label10.Text = "DeviceDateTime:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(590, 35)
        Me.Label9.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(133, 26)
        Me.Label9.TabIndex = 40
        Me.Label9.Text = "DeviceTime:"
        '
        'lstVsPairs
        '
        Me.lstVsPairs.BackColor = System.Drawing.Color.WhiteSmoke
        Me.lstVsPairs.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lstVsPairs.FormattingEnabled = True
        Me.lstVsPairs.ItemHeight = 25
        Me.lstVsPairs.Location = New System.Drawing.Point(800, 306)
        Me.lstVsPairs.Margin = New System.Windows.Forms.Padding(6)
        Me.lstVsPairs.Name = "lstVsPairs"
        Me.lstVsPairs.ScrollAlwaysVisible = True
        Me.lstVsPairs.Size = New System.Drawing.Size(704, 202)
        Me.lstVsPairs.TabIndex = 39
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(1088, 279)
        Me.Label8.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(95, 26)
        Me.Label8.TabIndex = 38
        Me.Label8.Tag = " "
        Me.Label8.Text = "VsPairs"
        '
        'picDevRef
        '
        Me.picDevRef.Image = CType(resources.GetObject("picDevRef.Image"), System.Drawing.Image)
        Me.picDevRef.Location = New System.Drawing.Point(12, 56)
        Me.picDevRef.Margin = New System.Windows.Forms.Padding(6)
        Me.picDevRef.Name = "picDevRef"
        Me.picDevRef.Size = New System.Drawing.Size(64, 42)
        Me.picDevRef.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picDevRef.TabIndex = 36
        Me.picDevRef.TabStop = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(78, 64)
        Me.Label3.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(109, 26)
        Me.Label3.TabIndex = 35
        Me.Label3.Text = "Dev. Ref.:"
        '
        'lblDevRef
        '
        Me.lblDevRef.AutoSize = True
        Me.lblDevRef.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblDevRef.Location = New System.Drawing.Point(184, 64)
        Me.lblDevRef.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblDevRef.Name = "lblDevRef"
        Me.lblDevRef.Size = New System.Drawing.Size(83, 25)
        Me.lblDevRef.TabIndex = 34
        Me.lblDevRef.Text = "DevRef"
        '
        'txtString
        '
        Me.txtString.BackColor = System.Drawing.Color.WhiteSmoke
        Me.txtString.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtString.Location = New System.Drawing.Point(224, 140)
        Me.txtString.Margin = New System.Windows.Forms.Padding(6)
        Me.txtString.Multiline = True
        Me.txtString.Name = "txtString"
        Me.txtString.ReadOnly = True
        Me.txtString.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtString.Size = New System.Drawing.Size(534, 142)
        Me.txtString.TabIndex = 33
        '
        'picString
        '
        Me.picString.Image = CType(resources.GetObject("picString.Image"), System.Drawing.Image)
        Me.picString.Location = New System.Drawing.Point(12, 132)
        Me.picString.Margin = New System.Windows.Forms.Padding(6)
        Me.picString.Name = "picString"
        Me.picString.Size = New System.Drawing.Size(64, 42)
        Me.picString.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picString.TabIndex = 32
        Me.picString.TabStop = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(76, 140)
        Me.Label7.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(142, 26)
        Me.Label7.TabIndex = 31
        Me.Label7.Text = "DeviceString:"
        '
        'picCode
        '
        Me.picCode.Image = CType(resources.GetObject("picCode.Image"), System.Drawing.Image)
        Me.picCode.Location = New System.Drawing.Point(286, 56)
        Me.picCode.Margin = New System.Windows.Forms.Padding(6)
        Me.picCode.Name = "picCode"
        Me.picCode.Size = New System.Drawing.Size(64, 42)
        Me.picCode.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picCode.TabIndex = 29
        Me.picCode.TabStop = False
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(350, 64)
        Me.Label6.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(70, 26)
        Me.Label6.TabIndex = 28
        Me.Label6.Text = "Code:"
        '
        'lblCode
        '
        Me.lblCode.AutoSize = True
        Me.lblCode.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblCode.Location = New System.Drawing.Point(416, 64)
        Me.lblCode.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblCode.Name = "lblCode"
        Me.lblCode.Size = New System.Drawing.Size(59, 25)
        Me.lblCode.TabIndex = 27
        Me.lblCode.Text = "code"
        '
        'picAddress
        '
        Me.picAddress.Image = CType(resources.GetObject("picAddress.Image"), System.Drawing.Image)
        Me.picAddress.Location = New System.Drawing.Point(12, 11)
        Me.picAddress.Margin = New System.Windows.Forms.Padding(6)
        Me.picAddress.Name = "picAddress"
        Me.picAddress.Size = New System.Drawing.Size(64, 42)
        Me.picAddress.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picAddress.TabIndex = 26
        Me.picAddress.TabStop = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(76, 18)
        Me.Label5.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(98, 26)
        Me.Label5.TabIndex = 25
        Me.Label5.Text = "Address:"
        '
        'lblAddress
        '
        Me.lblAddress.AutoSize = True
        Me.lblAddress.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblAddress.Location = New System.Drawing.Point(170, 18)
        Me.lblAddress.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblAddress.Name = "lblAddress"
        Me.lblAddress.Size = New System.Drawing.Size(89, 25)
        Me.lblAddress.TabIndex = 24
        Me.lblAddress.Text = "address"
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblStatus.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblStatus.Location = New System.Drawing.Point(1220, 135)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(284, 87)
        Me.lblStatus.TabIndex = 23
        Me.lblStatus.Text = "status"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(1140, 135)
        Me.Label4.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(80, 26)
        Me.Label4.TabIndex = 22
        Me.Label4.Text = "Status:"
        '
        'picStatus
        '
        Me.picStatus.Image = CType(resources.GetObject("picStatus.Image"), System.Drawing.Image)
        Me.picStatus.Location = New System.Drawing.Point(1076, 127)
        Me.picStatus.Margin = New System.Windows.Forms.Padding(6)
        Me.picStatus.Name = "picStatus"
        Me.picStatus.Size = New System.Drawing.Size(64, 42)
        Me.picStatus.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picStatus.TabIndex = 21
        Me.picStatus.TabStop = False
        '
        'picValue
        '
        Me.picValue.Image = CType(resources.GetObject("picValue.Image"), System.Drawing.Image)
        Me.picValue.Location = New System.Drawing.Point(1236, 262)
        Me.picValue.Margin = New System.Windows.Forms.Padding(6)
        Me.picValue.Name = "picValue"
        Me.picValue.Size = New System.Drawing.Size(64, 42)
        Me.picValue.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picValue.TabIndex = 20
        Me.picValue.TabStop = False
        Me.picValue.Tag = " "
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(1296, 269)
        Me.Label2.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(141, 26)
        Me.Label2.TabIndex = 19
        Me.Label2.Tag = "           "
        Me.Label2.Text = "DeviceValue:"
        '
        'lblValue
        '
        Me.lblValue.AutoSize = True
        Me.lblValue.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblValue.Location = New System.Drawing.Point(1434, 269)
        Me.lblValue.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblValue.Name = "lblValue"
        Me.lblValue.Size = New System.Drawing.Size(64, 25)
        Me.lblValue.TabIndex = 17
        Me.lblValue.Tag = "                "
        Me.lblValue.Text = "value"
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label21.Location = New System.Drawing.Point(11, 94)
        Me.Label21.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(174, 26)
        Me.Label21.TabIndex = 71
        Me.Label21.Tag = " "
        Me.Label21.Text = "Device Search:"
        '
        'txtSearch
        '
        Me.txtSearch.Location = New System.Drawing.Point(92, 120)
        Me.txtSearch.Margin = New System.Windows.Forms.Padding(6)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(274, 31)
        Me.txtSearch.TabIndex = 67
        '
        'lblClipBoard
        '
        Me.lblClipBoard.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblClipBoard.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblClipBoard.Location = New System.Drawing.Point(378, 10)
        Me.lblClipBoard.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblClipBoard.Name = "lblClipBoard"
        Me.lblClipBoard.Size = New System.Drawing.Size(1148, 133)
        Me.lblClipBoard.TabIndex = 12
        Me.lblClipBoard.Text = "xxxx"
        '
        'lblClipLabel
        '
        Me.lblClipLabel.AutoSize = True
        Me.lblClipLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblClipLabel.Location = New System.Drawing.Point(268, 10)
        Me.lblClipLabel.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblClipLabel.Name = "lblClipLabel"
        Me.lblClipLabel.Size = New System.Drawing.Size(111, 26)
        Me.lblClipLabel.TabIndex = 13
        Me.lblClipLabel.Text = "Clipboard:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(70, 198)
        Me.Label1.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(152, 26)
        Me.Label1.TabIndex = 14
        Me.Label1.Text = "Select Device:"
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.radUseName)
        Me.Panel1.Controls.Add(Me.radUseDevRef)
        Me.Panel1.Location = New System.Drawing.Point(225, 37)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(6)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(146, 81)
        Me.Panel1.TabIndex = 15
        '
        'radUseName
        '
        Me.radUseName.AutoSize = True
        Me.radUseName.Location = New System.Drawing.Point(6, 44)
        Me.radUseName.Margin = New System.Windows.Forms.Padding(6)
        Me.radUseName.Name = "radUseName"
        Me.radUseName.Size = New System.Drawing.Size(99, 29)
        Me.radUseName.TabIndex = 1
        Me.radUseName.TabStop = True
        Me.radUseName.Text = "Name"
        Me.radUseName.UseVisualStyleBackColor = True
        '
        'radUseDevRef
        '
        Me.radUseDevRef.AutoSize = True
        Me.radUseDevRef.Location = New System.Drawing.Point(6, 6)
        Me.radUseDevRef.Margin = New System.Windows.Forms.Padding(6)
        Me.radUseDevRef.Name = "radUseDevRef"
        Me.radUseDevRef.Size = New System.Drawing.Size(114, 29)
        Me.radUseDevRef.TabIndex = 0
        Me.radUseDevRef.TabStop = True
        Me.radUseDevRef.Text = "DevRef"
        Me.radUseDevRef.UseVisualStyleBackColor = True
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(5, 7)
        Me.Label17.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(127, 25)
        Me.Label17.TabIndex = 16
        Me.Label17.Text = "CYNOREL Object:"
        '
        'txtHs3Object
        '
        Me.txtHs3Object.Location = New System.Drawing.Point(126, 4)
        Me.txtHs3Object.Margin = New System.Windows.Forms.Padding(6)
        Me.txtHs3Object.Name = "txtHs3Object"
        Me.txtHs3Object.Size = New System.Drawing.Size(83, 31)
        Me.txtHs3Object.TabIndex = 17
        '
        'btnRefresh
        '
        Me.btnRefresh.Location = New System.Drawing.Point(1466, 189)
        Me.btnRefresh.Margin = New System.Windows.Forms.Padding(6)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(104, 38)
        Me.btnRefresh.TabIndex = 18
        Me.btnRefresh.Text = "Refresh"
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'tmrChangeDevice
        '
        '
        'lblLocation2
        '
        Me.lblLocation2.AutoSize = True
        Me.lblLocation2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLocation2.Location = New System.Drawing.Point(236, 166)
        Me.lblLocation2.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblLocation2.Name = "lblLocation2"
        Me.lblLocation2.Size = New System.Drawing.Size(115, 26)
        Me.lblLocation2.TabIndex = 20
        Me.lblLocation2.Text = "Location2"
        '
        'lblLocation
        '
        Me.lblLocation.AutoSize = True
        Me.lblLocation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLocation.Location = New System.Drawing.Point(580, 166)
        Me.lblLocation.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblLocation.Name = "lblLocation"
        Me.lblLocation.Size = New System.Drawing.Size(102, 26)
        Me.lblLocation.TabIndex = 21
        Me.lblLocation.Text = "Location"
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblName.Location = New System.Drawing.Point(972, 166)
        Me.lblName.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(75, 26)
        Me.lblName.TabIndex = 22
        Me.lblName.Text = "Name"
        '
        'DataGridViewImageColumn1
        '
        Me.DataGridViewImageColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.DataGridViewImageColumn1.HeaderText = "Copy"
        Me.DataGridViewImageColumn1.Image = My.Resources.Resources.copy
        Me.DataGridViewImageColumn1.ImageLayout = System.Windows.Forms.DataGridViewImageCellLayout.Stretch
        Me.DataGridViewImageColumn1.Name = "DataGridViewImageColumn1"
        Me.DataGridViewImageColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewImageColumn1.Width = 37
        '
        'picGridIcon
        '
        Me.picGridIcon.Image = My.Resources.Resources.Grid
        Me.picGridIcon.Location = New System.Drawing.Point(7, 123)
        Me.picGridIcon.Name = "picGridIcon"
        Me.picGridIcon.Size = New System.Drawing.Size(64, 64)
        Me.picGridIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picGridIcon.TabIndex = 72
        Me.picGridIcon.TabStop = False
        Me.TTonBridIcon.SetToolTip(Me.picGridIcon, "Display Device Grid")
        '
        'picCopy
        '
        Me.picCopy.Image = CType(resources.GetObject("picCopy.Image"), System.Drawing.Image)
        Me.picCopy.Location = New System.Drawing.Point(11, 191)
        Me.picCopy.Margin = New System.Windows.Forms.Padding(6)
        Me.picCopy.Name = "picCopy"
        Me.picCopy.Size = New System.Drawing.Size(64, 42)
        Me.picCopy.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picCopy.TabIndex = 11
        Me.picCopy.TabStop = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(1582, 1083)
        Me.Controls.Add(Me.picGridIcon)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.lblLocation)
        Me.Controls.Add(Me.lblLocation2)
        Me.Controls.Add(Me.btnRefresh)
        Me.Controls.Add(Me.txtHs3Object)
        Me.Controls.Add(Me.Label17)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblClipLabel)
        Me.Controls.Add(Me.lblClipBoard)
        Me.Controls.Add(Me.picCopy)
        Me.Controls.Add(Me.Label21)
        Me.Controls.Add(Me.txtSearch)
        Me.Controls.Add(Me.pnlDeviceInfo)
        Me.Controls.Add(Me.cboName)
        Me.Controls.Add(Me.cboLocation2)
        Me.Controls.Add(Me.cboLocation1)
        Me.Controls.Add(Me.lblMessages)
        Me.Controls.Add(Me.lblIpAddress)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(6)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "galteRel"
        Me.TransparencyKey = System.Drawing.Color.DarkGray
        Me.pnlDeviceInfo.ResumeLayout(False)
        Me.pnlDeviceInfo.PerformLayout()
        CType(Me.picControlUse, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picMisc, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picDeviceType, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdRelationships, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picCAPIStatus, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdCapi, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picDeviceLastChange, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picDeviceDateTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picDeviceTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picDevRef, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picString, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picCode, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picAddress, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picStatus, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picValue, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.picGridIcon, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picCopy, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblIpAddress As System.Windows.Forms.Label
    Friend WithEvents tmrStartup As System.Windows.Forms.Timer
    Friend WithEvents lblMessages As System.Windows.Forms.Label
    Friend WithEvents cboLocation1 As System.Windows.Forms.ComboBox
    Friend WithEvents cboLocation2 As System.Windows.Forms.ComboBox
    Friend WithEvents cboName As System.Windows.Forms.ComboBox
    Friend WithEvents pnlDeviceInfo As System.Windows.Forms.Panel
    Friend WithEvents lblValue As System.Windows.Forms.Label
    Friend WithEvents picCopy As System.Windows.Forms.PictureBox
    Friend WithEvents lblClipBoard As System.Windows.Forms.Label
    Friend WithEvents lblClipLabel As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents picValue As System.Windows.Forms.PictureBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents picStatus As System.Windows.Forms.PictureBox
    Friend WithEvents picAddress As System.Windows.Forms.PictureBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblAddress As System.Windows.Forms.Label
    Friend WithEvents picCode As System.Windows.Forms.PictureBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents lblCode As System.Windows.Forms.Label
    Friend WithEvents picString As System.Windows.Forms.PictureBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtString As System.Windows.Forms.TextBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents radUseName As System.Windows.Forms.RadioButton
    Friend WithEvents radUseDevRef As System.Windows.Forms.RadioButton
    Friend WithEvents picDevRef As System.Windows.Forms.PictureBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblDevRef As System.Windows.Forms.Label
    Friend WithEvents lstVsPairs As System.Windows.Forms.ListBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents lblDeviceLastChange As System.Windows.Forms.Label
    Friend WithEvents lblDeviceDateTime As System.Windows.Forms.Label
    Friend WithEvents lblDeviceTime As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents picDeviceTime As System.Windows.Forms.PictureBox
    Friend WithEvents picDeviceLastChange As System.Windows.Forms.PictureBox
    Friend WithEvents picDeviceDateTime As System.Windows.Forms.PictureBox
    Friend WithEvents lblDeviceSubType As System.Windows.Forms.Label
    Friend WithEvents lblDeviceType As System.Windows.Forms.Label
    Friend WithEvents lblDeviceApi As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents label45 As System.Windows.Forms.Label
    Friend WithEvents lblDeviceInfo As System.Windows.Forms.Label
    Friend WithEvents grdCapi As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridViewImageColumn1 As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents colCopy As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colExecute As System.Windows.Forms.DataGridViewButtonColumn
    Friend WithEvents colValue As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLabel As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lblCAPIStatus As System.Windows.Forms.Label
    Friend WithEvents picCAPIStatus As System.Windows.Forms.PictureBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents txtHs3Object As System.Windows.Forms.TextBox
    Friend WithEvents btnRefresh As System.Windows.Forms.Button
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents grdRelationships As System.Windows.Forms.DataGridView
    Friend WithEvents colNode As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDevRef As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDisplay As System.Windows.Forms.DataGridViewButtonColumn
    Friend WithEvents tmrChangeDevice As System.Windows.Forms.Timer
    Friend WithEvents cboEvents As System.Windows.Forms.ComboBox
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents btnEvent As System.Windows.Forms.Button
    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents lblLocation2 As System.Windows.Forms.Label
    Friend WithEvents lblLocation As System.Windows.Forms.Label
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents tipDebugFile As System.Windows.Forms.ToolTip
    Friend WithEvents lstMisc As System.Windows.Forms.ListBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents btnRunScript As System.Windows.Forms.Button
    Friend WithEvents txtScriptParms As System.Windows.Forms.TextBox
    Friend WithEvents txtScriptName As System.Windows.Forms.TextBox
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents txtScriptEntryPoint As System.Windows.Forms.TextBox
    Friend WithEvents lblInterface As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents lblDeviceTypeDeviceInfo As System.Windows.Forms.Label
    Friend WithEvents picDeviceType As System.Windows.Forms.PictureBox
    Friend WithEvents tipDeviceInfo As System.Windows.Forms.ToolTip
    Friend WithEvents picMisc As System.Windows.Forms.PictureBox
    Friend WithEvents picGridIcon As System.Windows.Forms.PictureBox
    Friend WithEvents TTonBridIcon As System.Windows.Forms.ToolTip
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents lstControlUse As System.Windows.Forms.ListBox
    Friend WithEvents picControlUse As System.Windows.Forms.PictureBox

End Class
