Imports System.IO
Imports Xunit
Imports Scheduler

''' <summary>
''' The program's menu in the views' navbar (its menu keys and the pages that plug-ins register)
''' and where the update page sends the browser after a package install, through the core's page
''' code (Web_UI_BootstrapDefault.GetPage and postBackProc) in a program folder of their own, with
''' an admin user of the core's user list.
''' </summary>
<Collection("Run alone")>
Public Class WebMenuTests
    Inherits PagesFolder

    ''' <summary>A plug-in's page object, as a plug-in registers it (link, linktext, page_title).</summary>
    Public Class PorchPage
        Public link As String
        Public linktext As String
        Public page_title As String
    End Class

    Public Sub New()
        MyBase.New("menutest", "scripts")
    End Sub

    <Fact>
    Public Sub TheNavbarListsTheMenuKeysAndAPluginsRegisteredPages()
        Global_Vars.hsiface.RegisterLinkEx(New PorchPage With {.link = "porch_status", .linktext = "Porch status", .page_title = "Porch status"}, "Porch")
        Global_Vars.hsiface.RegisterConfigLink(New PorchPage With {.link = "porch_config", .linktext = "Porch setup", .page_title = "Porch setup"}, "Porch")
        Try
            Dim body As String = page.GetPage(State("devices.html"), "")
            For Each href As String In {"/devices.html", "/log.html", "/cameras.html", "/cameras.html?tab=recordings", "/runscript.html", "/shop.html",
                                        "/interfaces", "/setup.html?tab=users", "/About", "/deviceutility", "/GlobalVariables"}
                Assert.Contains("<a href=""" & href & """>", body)
            Next
            Assert.DoesNotContain("help.html", body)
            Assert.Contains("Porch:", body)
            Assert.Contains("<a href=""/porch_config"">Config</a>", body)
            Assert.Contains("<a href=""/porch_status"">Porch status</a>", body)
        Finally
            Global_Vars.gWebServer.UnRegisterLinks("Porch", "")
            Global_Vars.gWebServer.UnRegisterConfigLink("Porch", "")
        End Try
    End Sub

    <Fact>
    Public Sub APluginsTopMenuItemHasAnIdWhenItsConfigPageComesFirst()
        Global_Vars.hsiface.RegisterConfigLink(New PorchPage With {.link = "porch_config", .linktext = "Porch setup", .page_title = "Porch setup"}, "Porch")
        Try
            Dim menu = Global_UtilsHS4.functions.plugin_menu_items(True, "Porch")
            Assert.Equal("Porch", menu.Single.sub_menu_id)
        Finally
            Global_Vars.gWebServer.UnRegisterConfigLink("Porch", "")
        End Try
    End Sub

    <Fact>
    Public Sub APackageInstalledFromTheShopSendsTheBrowserToTheInterfacesPage()
        ' the package: a file of the project and its install.txt (copy it into scripts\), at a file address
        Dim content As String = Path.Combine(Folder, "package")
        Directory.CreateDirectory(content)
        File.WriteAllText(Path.Combine(content, "PorchLight.vb"), "Sub Main(parm As Object)" & vbCrLf & "End Sub" & vbCrLf)
        File.WriteAllText(Path.Combine(content, "install.txt"), "PorchLight.vb,.\scripts,0" & vbCrLf)
        Dim zipped As String = Path.Combine(Folder, "porchlight.zip")
        Zip.ZipFile(content, zipped)
        Dim pkg As New UpdaterV2.clsUpdaterItem With {.PackageName = "Porch light", .EXEFile = "PorchLight.vb", .ID = "porchlight", .Version = "1.0.0.0", .UC = 63,
                                                     .ZipFile = New Uri(zipped).AbsoluteUri}
        UpdaterV2.UpdaterPackages.Packages.Add(pkg)
        Try
            Dim answer As String = page.postBackProc(State("shop.html"), "action=plug_install&plugid=porchlight&version=1.0.0.0")
            Assert.True(File.Exists(Path.Combine(Folder, "scripts", "PorchLight.vb")), answer)
            Assert.Contains("""newpage"",""/interfaces""", answer.Replace(" ", ""))
        Finally
            UpdaterV2.UpdaterPackages.Packages.Remove(pkg)
        End Try
    End Sub

End Class
