Partial Public NotInheritable Class HS_main1
    Inherits System.Windows.Forms.Form


    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(HS_main1))
        Me.StatusBarPanel1 = New System.Windows.Forms.ToolStripStatusLabel
        Me.StatusBarPanel2 = New System.Windows.Forms.ToolStripStatusLabel
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.MenuFile = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuOpen = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuSaveAs = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuImport = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuExit = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuEdit = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuInfraredSignals = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuSetup = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuScripts = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuMinimizeToSystemTray = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuStartMinimized = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuXCloses = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuDisableSplashScreen = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuView = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuDevices = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuEvents = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuStartPage = New System.Windows.Forms.ToolStripMenuItem
        Me.LicensesToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuTools = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuDisableFlash = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuEnableFlash = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuRestart = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuService = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuStartService = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuRestartService = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuStopService = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuInstallService = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuHelp = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuContents = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuUpdates = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuSystemInformation = New System.Windows.Forms.ToolStripMenuItem
        Me.SubMenuAbout = New System.Windows.Forms.ToolStripMenuItem
        Me.UpgradeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MnuPlug01 = New System.Windows.Forms.ToolStripMenuItem
        Me.MnuPlug02 = New System.Windows.Forms.ToolStripMenuItem
        Me.MnuPlug03 = New System.Windows.Forms.ToolStripMenuItem
        Me.MnuPlug04 = New System.Windows.Forms.ToolStripMenuItem
        Me.MnuPlug05 = New System.Windows.Forms.ToolStripMenuItem
        Me.MnuPlug06 = New System.Windows.Forms.ToolStripMenuItem
        Me.MnuPlug07 = New System.Windows.Forms.ToolStripMenuItem
        Me.MnuPlug08 = New System.Windows.Forms.ToolStripMenuItem
        Me.MnuPlug09 = New System.Windows.Forms.ToolStripMenuItem
        Me.MnuPlug10 = New System.Windows.Forms.ToolStripMenuItem
        Me.MnuPlug11 = New System.Windows.Forms.ToolStripMenuItem
        Me.ListView = New System.Windows.Forms.ListView
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.LblEvents = New System.Windows.Forms.Label
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContentsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Dim StatusStrip1 As System.Windows.Forms.StatusStrip = New System.Windows.Forms.StatusStrip
        StatusStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusBarPanel1, Me.StatusBarPanel2})
        StatusStrip1.Location = New System.Drawing.Point(0, 464)
        StatusStrip1.Name = "StatusBar1"
        StatusStrip1.Size = New System.Drawing.Size(615, 22)
        StatusStrip1.TabIndex = 2
        StatusStrip1.Text = "StatusBar1"
        '
        'StatusBarPanel1
        '
        Me.StatusBarPanel1.Name = "StatusBarPanel1"
        Me.StatusBarPanel1.Size = New System.Drawing.Size(26, 17)
        Me.StatusBarPanel1.Text = "Idle"
        '
        'StatusBarPanel2
        '
        Me.StatusBarPanel2.Name = "StatusBarPanel2"
        Me.StatusBarPanel2.Size = New System.Drawing.Size(0, 17)
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuFile, Me.MenuEdit, Me.MenuView, Me.MenuTools, Me.MenuService, Me.MenuHelp, Me.MnuPlug01, Me.MnuPlug02, Me.MnuPlug03, Me.MnuPlug04, Me.MnuPlug05, Me.MnuPlug06, Me.MnuPlug07, Me.MnuPlug08, Me.MnuPlug09, Me.MnuPlug10, Me.MnuPlug11})
        Me.MenuStrip1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(615, 61)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'MenuFile
        '
        Me.MenuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SubMenuOpen, Me.SubMenuSaveAs, Me.SubMenuImport, Me.SubMenuExit})
        Me.MenuFile.Name = "MenuFile"
        Me.MenuFile.Size = New System.Drawing.Size(37, 19)
        Me.MenuFile.Text = "File"
        '
        'SubMenuOpen
        '
        Me.SubMenuOpen.Name = "SubMenuOpen"
        Me.SubMenuOpen.Size = New System.Drawing.Size(126, 22)
        Me.SubMenuOpen.Text = "Open ..."
        '
        'SubMenuSaveAs
        '
        Me.SubMenuSaveAs.Name = "SubMenuSaveAs"
        Me.SubMenuSaveAs.Size = New System.Drawing.Size(126, 22)
        Me.SubMenuSaveAs.Text = "Save As ..."
        '
        'SubMenuImport
        '
        Me.SubMenuImport.Name = "SubMenuImport"
        Me.SubMenuImport.Size = New System.Drawing.Size(126, 22)
        Me.SubMenuImport.Text = "Import ..."
        '
        'SubMenuExit
        '
        Me.SubMenuExit.Name = "SubMenuExit"
        Me.SubMenuExit.Size = New System.Drawing.Size(126, 22)
        Me.SubMenuExit.Text = "Exit"
        '
        'MenuEdit
        '
        Me.MenuEdit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SubMenuInfraredSignals, Me.SubMenuSetup, Me.SubMenuScripts, Me.SubMenuMinimizeToSystemTray, Me.SubMenuStartMinimized, Me.SubMenuXCloses, Me.SubMenuDisableSplashScreen})
        Me.MenuEdit.Name = "MenuEdit"
        Me.MenuEdit.Size = New System.Drawing.Size(39, 19)
        Me.MenuEdit.Text = "Edit"
        '
        'SubMenuInfraredSignals
        '
        Me.SubMenuInfraredSignals.Name = "SubMenuInfraredSignals"
        Me.SubMenuInfraredSignals.Size = New System.Drawing.Size(204, 22)
        Me.SubMenuInfraredSignals.Text = "Infrared Signals ..."
        '
        'SubMenuSetup
        '
        Me.SubMenuSetup.Name = "SubMenuSetup"
        Me.SubMenuSetup.Size = New System.Drawing.Size(204, 22)
        Me.SubMenuSetup.Text = "Setup ..."
        '
        'SubMenuScripts
        '
        Me.SubMenuScripts.Name = "SubMenuScripts"
        Me.SubMenuScripts.Size = New System.Drawing.Size(204, 22)
        Me.SubMenuScripts.Text = "Scripts ..."
        '
        'SubMenuMinimizeToSystemTray
        '
        Me.SubMenuMinimizeToSystemTray.Name = "SubMenuMinimizeToSystemTray"
        Me.SubMenuMinimizeToSystemTray.Size = New System.Drawing.Size(204, 22)
        Me.SubMenuMinimizeToSystemTray.Text = "Minimize to System Tray"
        '
        'SubMenuStartMinimized
        '
        Me.SubMenuStartMinimized.Name = "SubMenuStartMinimized"
        Me.SubMenuStartMinimized.Size = New System.Drawing.Size(204, 22)
        Me.SubMenuStartMinimized.Text = "Start Minimized"
        '
        'SubMenuXCloses
        '
        Me.SubMenuXCloses.Name = "SubMenuXCloses"
        Me.SubMenuXCloses.Size = New System.Drawing.Size(204, 22)
        Me.SubMenuXCloses.Text = """X"" Closes BravoBex"
        '
        'SubMenuDisableSplashScreen
        '
        Me.SubMenuDisableSplashScreen.Name = "SubMenuDisableSplashScreen"
        Me.SubMenuDisableSplashScreen.Size = New System.Drawing.Size(204, 22)
        Me.SubMenuDisableSplashScreen.Text = "Disable Splash Screen"
        '
        'MenuView
        '
        Me.MenuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SubMenuDevices, Me.SubMenuEvents, Me.SubMenuStartPage, Me.LicensesToolStripMenuItem1})
        Me.MenuView.Name = "MenuView"
        Me.MenuView.Size = New System.Drawing.Size(44, 19)
        Me.MenuView.Text = "View"
        '
        'SubMenuDevices
        '
        Me.SubMenuDevices.Name = "SubMenuDevices"
        Me.SubMenuDevices.Size = New System.Drawing.Size(151, 22)
        Me.SubMenuDevices.Text = "Devices/Status"
        '
        'SubMenuEvents
        '
        Me.SubMenuEvents.Name = "SubMenuEvents"
        Me.SubMenuEvents.Size = New System.Drawing.Size(151, 22)
        Me.SubMenuEvents.Text = "Events"
        '
        'SubMenuStartPage
        '
        Me.SubMenuStartPage.Name = "SubMenuStartPage"
        Me.SubMenuStartPage.Size = New System.Drawing.Size(151, 22)
        Me.SubMenuStartPage.Text = "Start Page"
        '
        'LicensesToolStripMenuItem1
        '
        Me.LicensesToolStripMenuItem1.Name = "LicensesToolStripMenuItem1"
        Me.LicensesToolStripMenuItem1.Size = New System.Drawing.Size(151, 22)
        Me.LicensesToolStripMenuItem1.Text = "Licenses"
        '
        'MenuTools
        '
        Me.MenuTools.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SubMenuDisableFlash, Me.SubMenuEnableFlash, Me.SubMenuRestart})
        Me.MenuTools.Name = "MenuTools"
        Me.MenuTools.Size = New System.Drawing.Size(48, 19)
        Me.MenuTools.Text = "Tools"
        '
        'SubMenuDisableFlash
        '
        Me.SubMenuDisableFlash.Name = "SubMenuDisableFlash"
        Me.SubMenuDisableFlash.Size = New System.Drawing.Size(200, 22)
        Me.SubMenuDisableFlash.Text = "Disable Flash Protection"
        '
        'SubMenuEnableFlash
        '
        Me.SubMenuEnableFlash.Name = "SubMenuEnableFlash"
        Me.SubMenuEnableFlash.Size = New System.Drawing.Size(200, 22)
        Me.SubMenuEnableFlash.Text = "Enable Flash Protection"
        '
        'SubMenuRestart
        '
        Me.SubMenuRestart.Name = "SubMenuRestart"
        Me.SubMenuRestart.Size = New System.Drawing.Size(200, 22)
        Me.SubMenuRestart.Text = "Restart BravoBex"
        '
        'MenuService
        '
        Me.MenuService.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SubMenuStartService, Me.SubMenuRestartService, Me.SubMenuStopService, Me.SubMenuInstallService})
        Me.MenuService.Name = "MenuService"
        Me.MenuService.Size = New System.Drawing.Size(56, 19)
        Me.MenuService.Text = "Service"
        '
        'SubMenuStartService
        '
        Me.SubMenuStartService.Name = "SubMenuStartService"
        Me.SubMenuStartService.Size = New System.Drawing.Size(203, 22)
        Me.SubMenuStartService.Text = "Start"
        '
        'SubMenuRestartService
        '
        Me.SubMenuRestartService.Name = "SubMenuRestartService"
        Me.SubMenuRestartService.Size = New System.Drawing.Size(203, 22)
        Me.SubMenuRestartService.Text = "Restart"
        '
        'SubMenuStopService
        '
        Me.SubMenuStopService.Name = "SubMenuStopService"
        Me.SubMenuStopService.Size = New System.Drawing.Size(203, 22)
        Me.SubMenuStopService.Text = "Stop"
        '
        'SubMenuInstallService
        '
        Me.SubMenuInstallService.Name = "SubMenuInstallService"
        Me.SubMenuInstallService.Size = New System.Drawing.Size(203, 22)
        Me.SubMenuInstallService.Text = "Install BravoBex Service"
        '
        'MenuHelp
        '
        Me.MenuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ContentsToolStripMenuItem, Me.SubMenuContents, Me.SubMenuUpdates, Me.SubMenuSystemInformation, Me.SubMenuAbout, Me.UpgradeToolStripMenuItem})
        Me.MenuHelp.Name = "MenuHelp"
        Me.MenuHelp.Size = New System.Drawing.Size(44, 19)
        Me.MenuHelp.Text = "Help"
        '
        'SubMenuContents
        '
        Me.SubMenuContents.Name = "SubMenuContents"
        Me.SubMenuContents.Size = New System.Drawing.Size(190, 22)
        Me.SubMenuContents.Text = "Help Resources"
        '
        'SubMenuUpdates
        '
        Me.SubMenuUpdates.Name = "SubMenuUpdates"
        Me.SubMenuUpdates.Size = New System.Drawing.Size(190, 22)
        Me.SubMenuUpdates.Text = "Updates ..."
        '
        'SubMenuSystemInformation
        '
        Me.SubMenuSystemInformation.Name = "SubMenuSystemInformation"
        Me.SubMenuSystemInformation.Size = New System.Drawing.Size(190, 22)
        Me.SubMenuSystemInformation.Text = "System Information ..."
        '
        'SubMenuAbout
        '
        Me.SubMenuAbout.Name = "SubMenuAbout"
        Me.SubMenuAbout.Size = New System.Drawing.Size(190, 22)
        Me.SubMenuAbout.Text = "About ..."
        '
        'UpgradeToolStripMenuItem
        '
        Me.UpgradeToolStripMenuItem.Name = "UpgradeToolStripMenuItem"
        Me.UpgradeToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.UpgradeToolStripMenuItem.Text = "Upgrade ..."
        '
        'MnuPlug01
        '
        Me.MnuPlug01.Name = "MnuPlug01"
        Me.MnuPlug01.Size = New System.Drawing.Size(80, 19)
        Me.MnuPlug01.Text = "mnuPlug01"
        Me.MnuPlug01.Visible = False
        '
        'MnuPlug02
        '
        Me.MnuPlug02.Name = "MnuPlug02"
        Me.MnuPlug02.Size = New System.Drawing.Size(80, 19)
        Me.MnuPlug02.Text = "mnuPlug02"
        Me.MnuPlug02.Visible = False
        '
        'MnuPlug03
        '
        Me.MnuPlug03.Name = "MnuPlug03"
        Me.MnuPlug03.Size = New System.Drawing.Size(80, 19)
        Me.MnuPlug03.Text = "mnuPlug03"
        Me.MnuPlug03.Visible = False
        '
        'MnuPlug04
        '
        Me.MnuPlug04.Name = "MnuPlug04"
        Me.MnuPlug04.Size = New System.Drawing.Size(80, 19)
        Me.MnuPlug04.Text = "mnuPlug04"
        Me.MnuPlug04.Visible = False
        '
        'MnuPlug05
        '
        Me.MnuPlug05.Name = "MnuPlug05"
        Me.MnuPlug05.Size = New System.Drawing.Size(80, 19)
        Me.MnuPlug05.Text = "mnuPlug05"
        Me.MnuPlug05.Visible = False
        '
        'MnuPlug06
        '
        Me.MnuPlug06.Name = "MnuPlug06"
        Me.MnuPlug06.Size = New System.Drawing.Size(80, 19)
        Me.MnuPlug06.Text = "mnuPlug06"
        Me.MnuPlug06.Visible = False
        '
        'MnuPlug07
        '
        Me.MnuPlug07.Name = "MnuPlug07"
        Me.MnuPlug07.Size = New System.Drawing.Size(80, 19)
        Me.MnuPlug07.Text = "mnuPlug07"
        Me.MnuPlug07.Visible = False
        '
        'MnuPlug08
        '
        Me.MnuPlug08.Name = "MnuPlug08"
        Me.MnuPlug08.Size = New System.Drawing.Size(80, 19)
        Me.MnuPlug08.Text = "mnuPlug08"
        Me.MnuPlug08.Visible = False
        '
        'MnuPlug09
        '
        Me.MnuPlug09.Name = "MnuPlug09"
        Me.MnuPlug09.Size = New System.Drawing.Size(80, 19)
        Me.MnuPlug09.Text = "mnuPlug09"
        Me.MnuPlug09.Visible = False
        '
        'MnuPlug10
        '
        Me.MnuPlug10.Name = "MnuPlug10"
        Me.MnuPlug10.Size = New System.Drawing.Size(80, 19)
        Me.MnuPlug10.Text = "mnuPlug10"
        Me.MnuPlug10.Visible = False
        '
        'MnuPlug11
        '
        Me.MnuPlug11.Name = "MnuPlug11"
        Me.MnuPlug11.Size = New System.Drawing.Size(80, 19)
        Me.MnuPlug11.Text = "mnuPlug11"
        Me.MnuPlug11.Visible = False
        '
        'ListView
        '
        Me.ListView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3})
        Me.ListView.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListView.FullRowSelect = True
        Me.ListView.Location = New System.Drawing.Point(7, 52)
        Me.ListView.Name = "ListView"
        Me.ListView.Size = New System.Drawing.Size(600, 409)
        Me.ListView.TabIndex = 1
        Me.ListView.UseCompatibleStateImageBehavior = False
        Me.ListView.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Date/Time"
        Me.ColumnHeader1.Width = 161
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Type"
        Me.ColumnHeader2.Width = 129
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Message"
        Me.ColumnHeader3.Width = 2000
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'LblEvents
        '
        Me.LblEvents.AutoSize = True
        Me.LblEvents.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblEvents.Location = New System.Drawing.Point(12, 33)
        Me.LblEvents.Name = "LblEvents"
        Me.LblEvents.Size = New System.Drawing.Size(63, 16)
        Me.LblEvents.TabIndex = 5
        Me.LblEvents.Text = "Events:"
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Text = "NotifyIcon1"
        Me.NotifyIcon1.Visible = True
        '
        'ContentsToolStripMenuItem
        '
        Me.ContentsToolStripMenuItem.Name = "ContentsToolStripMenuItem"
        Me.ContentsToolStripMenuItem.Size = New System.Drawing.Size(190, 22)
        Me.ContentsToolStripMenuItem.Text = "Contents ..."
        '
        'HS_main1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(615, 486)
        Me.Controls.Add(Me.ListView)
        Me.Controls.Add(StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.LblEvents)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "HS_main1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "HS_main1"
        StatusStrip1.ResumeLayout(False)
        StatusStrip1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ListView As System.Windows.Forms.ListView
    Friend WithEvents MenuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuTools As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuService As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuPlug01 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuPlug02 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuPlug03 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuPlug04 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuPlug05 As System.Windows.Forms.ToolStripMenuItem
End Class
