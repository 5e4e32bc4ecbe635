Imports System.IO
Imports Xunit
Imports Scheduler

''' <summary>
''' The mail settings set on the setup page's e-mail tab (posted to the core's web server) and the
''' core started again over the same program folder: the start reads them from the settings file
''' and the mail sender logs in to the SMTP server (LoopbackSmtp, MailTests.vb) with the password set.
''' </summary>
Public Class MailSetupTests

    ''' <summary>The core in its domain; Send queues a mail as an event's e-mail action does.</summary>
    Public Class MailCoreHost
        Inherits CoreHost

        Public ReadOnly Property Ready As Boolean
            Get
                Return Global_Vars2.gSendEmail IsNot Nothing AndAlso Not Global_Vars2.gStartingUp
            End Get
        End Property

        Public Sub Send(ByVal addr As String, ByVal subject As String)
            Global_Vars2.gSendEmail.aq(addr, "", subject, "Sent after a restart.")
        End Sub
    End Class

    <Fact>
    Public Sub SmtpPasswordSetOnTheSetupPageLogsInAfterARestart()
        ' a password whose encrypted form holds bytes 80-9F (stored as hex in settings.ini)
        LogsInAfterARestart("Smtp-Secret-7", Function(port, html) "action=save_settings&gSMTPServer=127.0.0.1%3A" & port &
                                "&gSMTPUserName=core%40home.test&gSMTPPassword=Smtp-Secret-7&gSMTPFrom=core%40home.test")
    End Sub

    <Fact>
    Public Sub APasswordWithPlusAndPercentPostedByThePageScriptIsKeptAsTyped()
        ' the e-mail form as the page's script posts it: hsPage.form (site.js) over the fields as jQuery serializes them
        LogsInAfterARestart("Gate+Key%41", Function(port, html)
                                               Dim js As New Jint.Engine
                                               js.Execute("var sent=null,location={pathname:'/setup.html'},$=function(){return {serialize:function(){return 'action=save_settings&gSMTPServer=127.0.0.1%3A" & port &
                                                          "&gSMTPUserName=core%40home.test&gSMTPPassword=Gate%2BKey%2541&gSMTPFrom=core%40home.test';},find:function(){return {map:function(){return {get:function(){return [];}};}};}};};$.ajax=function(o){sent=o.data;};")
                                               js.Execute(File.ReadAllText(Path.Combine(html, "js", "site.js")))
                                               Return js.Evaluate("hsPage.post(hsPage.form({})), sent").ToString
                                           End Function)
    End Sub

    ''' <summary>The form (of the SMTP port and the html folder) posted on the e-mail tab; then the core
    ''' starts again and logs in to the SMTP server with the password.</summary>
    Private Shared Sub LogsInAfterARestart(ByVal password As String, ByVal form As Func(Of Integer, String, String))
        Using server As New LoopbackSmtp("core@home.test", password)
            Using web As New WebServerFixture
                Assert.Equal(200, web.Request("POST", "/setup.html", form:="action=change_tab&id=email").Status)
                Assert.Equal(200, web.Request("POST", "/setup.html", form:=form(server.Port, Path.Combine(web.Folder, "html"))).Status)
                Assert.True(web.Host.ShutDown(120), "the core did not shut down")

                ' the restart: a new core over the same program folder
                Dim domain As AppDomain = AppDomain.CreateDomain("restart", Nothing, New AppDomainSetup With {.ApplicationBase = Path.Combine(web.Folder, "bin") & Path.DirectorySeparatorChar})
                Dim host As MailCoreHost = CType(domain.CreateInstanceAndUnwrap(GetType(MailCoreHost).Assembly.FullName, GetType(MailCoreHost).FullName), MailCoreHost)
                Try
                    host.Start(web.Folder)
                    Assert.True(EngineHarness.WaitFor(Function() host.Ready, 120), "the core did not start again")
                    host.Send("owner@home.test", "After a restart")
                    Assert.True(EngineHarness.WaitFor(Function() server.Messages.Count > 0, 30), "no mail reached the SMTP server; refused logins: " & server.RefusedLogins)
                    Assert.Equal("core@home.test", server.Messages(0).AuthenticatedAs)
                Finally
                    CoreHost.EndIn(host, domain, "")
                End Try
            End Using
        End Using
    End Sub

End Class
