' Declares the program's main window as a partial Windows Forms class that implements
' IAdminMessageReceiver. Its fields hold menu, tray-icon, list and status-bar controls, Boolean
' flags, a Windows service controller, two log queues and a TCP channel object. Dispose is the
' only method shown: it releases the designer's component container and then the base form.
Imports System
Imports System.Environment
Imports System.Threading
Imports HS2Util
Imports Scheduler
Imports System.Web

<Serializable()> <Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public NotInheritable Class HS_main1
    Inherits System.Windows.Forms.Form
    Implements IAdminMessageReceiver

    ''' <summary>
    ''' Container for designer-created components; Dispose frees it only when disposing is True.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Public giniFile As CiniFile
    ''' <summary>
    ''' WithEvents lets any method in the class attach to these menu items' events with a Handles
    ''' clause.
    ''' </summary>
    Friend WithEvents MnuPlug06 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuPlug07 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuPlug08 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuPlug09 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuPlug10 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuPlug11 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuSaveAs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuImport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuInfraredSignals As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuScripts As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuMinimizeToSystemTray As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuStartMinimized As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuDevices As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuEvents As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LicensesToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuDisableFlash As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuEnableFlash As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuRestart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuStartService As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuRestartService As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuStopService As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuInstallService As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuContents As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuUpdates As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuSystemInformation As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents StatusBarPanel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents StatusBarPanel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents LblEvents As System.Windows.Forms.Label
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents SubMenuXCloses As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuStartPage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SubMenuDisableSplashScreen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UpgradeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ContentsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Boolean fields start as False until something assigns them.
    ''' </summary>
    Private gMinimizeToSystemTray As Boolean
    Private gXcloses As Boolean
    Private gStartMinimized As Boolean

    Private gShutdownComplete As Boolean
    Private ConnectWhenRunning As Boolean
    Private DisconnectWhenStopped As Boolean
    ''' <summary>
    ''' Binds the ANSI entry point of the Win32 GetVersionEx; the structure goes ByRef so Windows
    ''' can fill it, its size field must be set before the call, and a zero return means failure.
    ''' </summary>
    Private Declare Function Kernel32GetVersionEx Lib "kernel32" Alias "GetVersionExA" (ByRef lpVersionInformation As OSVERSIONINFOEX) As Integer

    ''' <summary>
    ''' ServiceController from System.ServiceProcess, the framework type for querying, starting and
    ''' stopping a Windows service.
    ''' </summary>
    Private myService As System.ServiceProcess.ServiceController

    Private gServiceInstalled As Boolean
    Private gLoading As Boolean
    Private gLogToBalloon As Boolean

    Public sLogSelectedText As String
    ''' <summary>
    ''' Long in Visual Basic is a 64-bit integer.
    ''' </summary>
    Public lCharCount As Long

    ''' <summary>
    ''' One declaration gives all four names the Integer type.
    ''' </summary>
    Public lMainLeft, lMainTop, lMainWidth, lMainHeight As Integer

    ''' <summary>
    ''' Short limits the value to -32768 through 32767.
    ''' </summary>
    Public row As Short ' new record to be edited
    Public gThisHost As String
    Public bNotLocal As Boolean
    Public mnuClickName As String
    Public mnuClickIndex As Integer

    Public ctxMenu As System.Windows.Forms.ContextMenu

    Public gJustLoaded As Boolean
    Public HSMaxLog As Integer

    ''' <summary>
    ''' In Visual Basic .NET the trailing As Boolean applies to both names.
    ''' </summary>
    Public gLaunchWebStartup, gUseIEBrowser As Boolean

    Private ControlPageDisplayed As Boolean
    ''' <summary>
    ''' A legacy ContextMenu; the NotifyMenu items below are MenuItem objects, the item type that
    ''' ContextMenu holds.
    ''' </summary>
    Private contextMenu1 As System.Windows.Forms.ContextMenu

    Friend WithEvents NotifyMenuExit As System.Windows.Forms.MenuItem
    Friend WithEvents NotifyMenuLog As System.Windows.Forms.MenuItem
    Friend WithEvents NotifyMenuViewStatus As System.Windows.Forms.MenuItem
    Friend WithEvents NotifyMenuService As System.Windows.Forms.MenuItem


    ''' <summary>
    ''' Non-generic queue, so items come out as Object and need casting.
    ''' </summary>
    Private LogQ As System.Collections.Queue
    ''' <summary>
    ''' The unqualified Queue resolves through the imports in effect, so it need not be the same
    ''' type as LogQ.
    ''' </summary>
    Private LogQ_Real As Queue
    ''' <summary>
    ''' TCP channel type from the Genuine Channels library.
    ''' </summary>
    Private channel As Belikov.GenuineChannels.GenuineTcp.GenuineTcpChannel

    ''' <summary>
    ''' Marks the method as non-user code so the debugger steps over it.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' AndAlso skips the null check when disposing is False, the finalizer path on which other
        ' managed objects must not be touched.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Runs on both paths so the base form always releases its window handle and controls.
        MyBase.Dispose(disposing)
    End Sub

End Class
