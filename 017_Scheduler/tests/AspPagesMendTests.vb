Imports System.IO
Imports Xunit

''' <summary>
''' ASP pages of the html folder run by the core's web server (a post to an .asp page): a FILE
''' include beside the page is read, and an empty script block is passed over; an ASP.NET page
''' answers a post with a one-character body.
''' </summary>
Public Class AspPagesMendTests
    Implements IClassFixture(Of WebServerFixture)

    Private ReadOnly F As WebServerFixture

    Public Sub New(ByVal fixture As WebServerFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub AnAspPageShowsItsFileIncludeAndPassesAnEmptyBlock()
        Dim html As String = Path.Combine(F.Folder, "html")
        File.WriteAllText(Path.Combine(html, "part.inc"), "included-part")
        File.WriteAllText(Path.Combine(html, "incpage.asp"), "<!--#include file=""part.inc""-->|<% Response.Write(""from-script"") %>")
        Dim inc = F.Request("POST", "/incpage.asp", form:="a=1")
        Assert.Equal(200, inc.Status)
        Assert.Contains("included-part", inc.Body)
        Assert.Contains("from-script", inc.Body)

        File.WriteAllText(Path.Combine(html, "emptyblock.asp"), "before<% %>after")
        Dim empty = F.Request("POST", "/emptyblock.asp", form:="a=1")
        Assert.Equal(200, empty.Status)
        Assert.Contains("before", empty.Body)
        Assert.Contains("after", empty.Body)
    End Sub

    <Fact>
    Public Sub AnAspxPageAnswersAPostWithAOneCharacterBody()
        File.WriteAllText(Path.Combine(F.Folder, "html", "emptypost.aspx"), "<%@ Page Language=""C#"" %>aspx-answer")
        Dim r = F.Request("POST", "/emptypost.aspx", form:="a")
        Assert.Equal(200, r.Status)
        Assert.Contains("aspx-answer", r.Body)
    End Sub

End Class
