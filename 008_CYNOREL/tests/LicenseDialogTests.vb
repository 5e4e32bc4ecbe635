Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The licence dialog (DlgLicense) on the core's registration (SC_main.RegisterLicense), with the
''' licence server stand-in (which refuses every request) at the URL of the setting gLicenseServer.
''' </summary>
Public Class LicenseDialogTests
    Implements IClassFixture(Of LicenseDialogTests.StandIn)

    ''' <summary>
    ''' One licence server stand-in for the tests of this class, with the core's setting pointing at
    ''' it (Config\settings.ini beside the tests).
    ''' </summary>
    Public Class StandIn
        Implements IDisposable
        Public ReadOnly Server As New LicenseServer.LicenseServer(FreePort())
        Public Sub New()
            Server.Start()
            Dim dir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar), "Config")
            Directory.CreateDirectory(dir)
            File.WriteAllText(Path.Combine(dir, "settings.ini"), "[Settings]" & vbCrLf & "gLicenseServer=" & Server.Url & vbCrLf)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Server.Stop()
        End Sub
    End Class

    Private ReadOnly server As LicenseServer.LicenseServer

    Public Sub New(ByVal standIn As StandIn)
        server = standIn.Server
    End Sub

    <Fact>
    Public Sub ANonNumericLicenseIdIsRefusedByTheDialog()
        Dim before As Integer = server.Requests
        Dim shown As List(Of String) = RunDialog("not a number", "secret")
        Assert.Single(shown)
        Assert.Contains("License ID is not in the correct format", shown(0))
        Assert.Equal(before, server.Requests)
    End Sub

    <Fact>
    Public Sub ALicenseIsRefusedAsTheLicenseServerRefusesIt()
        Dim before As Integer = server.Requests
        Dim shown As List(Of String) = RunDialog("12345", "secret")
        Assert.Single(shown)
        Assert.Contains(LicenseServer.LicenseServer.RefusedMessage, shown(0))
        Assert.Contains("Code:" & LicenseServer.LicenseServer.RefusedCode.ToString, shown(0))
        Assert.Equal(before + 1, server.Requests)
        ' Nothing was registered.
        Assert.False(GlobalVars.gscmain.IsTrial)
        Assert.Equal(HomeSeerAPI.Enums.REGISTRATION_MODES.REG_UNREG, Scheduler.clsRegister.GetRegistrationStatus("hs4"))
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Fills the dialog in, presses OK and returns the text of each message box it showed (closing
    ''' each one).
    ''' </summary>
    Private Shared Function RunDialog(ByVal id As String, ByVal password As String) As List(Of String)
        Dim shown As New List(Of String)
        If GlobalVars.gscmain Is Nothing Then GlobalVars.gscmain = New Scheduler.SC_main
        Using dlg As New DlgLicense
            dlg.Show()
            Dim closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub()
                                        For Each f As Form In Application.OpenForms
                                            If f Is dlg Then Continue For
                                            shown.Add(f.Text & ": " & MessageText(f))
                                            f.Close()
                                            Exit For
                                        Next
                                    End Sub
            closer.Start()
            Find(dlg, "TxtID").Text = id
            Find(dlg, "TxtPW").Text = password
            DirectCast(Find(dlg, "OK_Button"), Button).PerformClick()
            closer.Stop()
            dlg.Close()
        End Using
        Return shown
    End Function

    ''' <summary>
    ''' The message of a message box form (Mono keeps it in the form's msgbox_text field).
    ''' </summary>
    Private Shared Function MessageText(ByVal f As Form) As String
        Dim fld As Reflection.FieldInfo = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If fld IsNot Nothing Then Return CStr(fld.GetValue(f))
        Return f.Text
    End Function

    Private Shared Function Find(ByVal parent As Control, ByVal name As String) As Control
        For Each c As Control In parent.Controls
            If c.Name = name Then Return c
            Dim inner As Control = Find(c, name)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

End Class
