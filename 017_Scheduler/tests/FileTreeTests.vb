Imports System.IO
Imports Xunit
Imports Scheduler

''' <summary>
''' The file browser of the setup pages (filesPageBuilder) as the file tree script posts to it:
''' the folder once encoded, and the extension list left out.
''' </summary>
Public Class FileTreeTests
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "filetree_" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "50% off+more"))
        File.WriteAllText(Path.Combine(Folder, "50% off+more", "notes.txt"), "x")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub

    <Fact>
    Public Sub AFolderWithPlusAndPercentListsAllItsFilesWithoutAnExtensionList()
        Dim files As New filesPageBuilder("")
        Dim list As String = files.postBackProc(Nothing, "dir=" & Uri.EscapeDataString(Folder & "/50% off+more/"))
        Assert.Contains(">notes.txt</a>", list)
    End Sub

    <Fact>
    Public Sub AMissingFolderGivesAnEmptyList()
        Dim files As New filesPageBuilder("")
        Dim list As String = files.postBackProc(Nothing, "dir=" & Uri.EscapeDataString(Folder & "/none/") & "&ext=*.*")
        Assert.Contains("jqueryFileTree", list)
        Assert.DoesNotContain("<li", list)
    End Sub

End Class
