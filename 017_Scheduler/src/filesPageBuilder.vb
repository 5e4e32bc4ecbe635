' Answers the file-tree postback. When the request carries a dir value, it returns an HTML list of
' that folder's visible subdirectories followed by its visible files that match the requested
' extensions. Any other request is passed to the base page builder.
Imports System.Text
Imports System.IO

Class filesPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String
        ' Data is a query string such as dir=C%3A%5C&ext=*, and ParseQueryString decodes its
        ' values.
        Dim parts As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(Data)
        If (parts("dir") <> "") Then
            'looks like (formClass example):
            'dir=C%3A%5C&ext=*
            Dim fileList As New StringBuilder
            ' Without an ext value, every file matches through this default.
            Dim ffext As String = "*.*"
            Dim fdir As String = parts("dir")
            If (parts("ext") <> "") Then ffext = Web.HttpUtility.UrlDecode(parts("ext"))

            Dim adir As IO.DirectoryInfo = Nothing
            Try
                adir = New IO.DirectoryInfo(FixPath(fdir))
                fileList.Append("<ul class=""jqueryFileTree"" style=""display: none;"">" + vbLf)
                For Each dir As DirectoryInfo In adir.GetDirectories
                    ' Entries flagged hidden or system are left out of the list.
                    If (dir.Attributes And (FileAttributes.System Or FileAttributes.Hidden)) = 0 Then
                        fileList.Append(vbTab + "<li class=""directory collapsed""><a href=""#"" rel=""" + Web.HttpUtility.HtmlAttributeEncode(fdir + dir.Name + "/") + """>" + Web.HttpUtility.HtmlEncode(dir.Name) + "</a></li>" + vbLf)
                    End If
                Next
            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine(ex.ToString)
                ' An unreadable or invalid folder yields an empty list instead of an error.
                Return "<ul class=""jqueryFileTree"" style=""display: none;"">" + vbLf + "</ul>" + vbCrLf
            End Try

            ' ext may hold several comma-separated patterns, each searched in turn, so a file that
            ' matches two patterns is listed twice.
            Dim filters() As String = Split(ffext, ",")
            For Each ext As String In filters
                Dim files() As FileInfo = adir.GetFiles(ext)
                For Each file As FileInfo In files
                    If (file.Attributes And (FileAttributes.System Or FileAttributes.Hidden)) = 0 Then
                        Dim ext2 As String = ""
                        ' Builds the CSS class from the extension. "Notes.TXT" has Extension
                        ' ".TXT", which gives "txt" and then "*txt", so the class is "file
                        ' ext_*txt". Files without an extension get "ext_".
                        If (file.Extension.Length > 1) Then
                            ext2 = (file.Extension.Substring(1)).ToLower
                            If (Not ext2.StartsWith("*")) Then ext2 = "*" + ext2

                        End If
                        Dim f_dir As String = fdir
                        fileList.Append(vbTab + "<li class=""file ext_" + Web.HttpUtility.HtmlAttributeEncode(ext2) + """><a href=""#"" rel=""" + Web.HttpUtility.HtmlAttributeEncode(f_dir + file.Name) + """>" + Web.HttpUtility.HtmlEncode(file.Name) + "</a></li>" + vbLf)
                    End If
                Next
            Next

            fileList.Append("</ul>" + vbCrLf)
            postBackProc = fileList.ToString

        Else
            postBackProc = MyBase.postBackProc(state, Data)
        End If

    End Function

End Class
