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
        Using server As New LoopbackSmtp("core@home.test", "Smtp-Secret-7")
            Using web As New WebServerFixture
                Assert.Equal(200, web.Request("POST", "/setup.html", form:="action=change_tab&id=email").Status)
                Assert.Equal(200, web.Request("POST", "/setup.html", form:="action=save_settings&gSMTPServer=127.0.0.1%3A" & server.Port &
                                              "&gSMTPUserName=core%40home.test&gSMTPPassword=Smtp-Secret-7&gSMTPFrom=core%40home.test").Status)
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
